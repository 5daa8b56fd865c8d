' Wires client-side script onto the project edit page's tab buttons, links and input fields, and
' handles the close, cancel and new actions. fp_ControlAttributes reads session permission flags
' and the project level, then either attaches an onclick script to each control or strips it. Each
' tab script calls showPanel and setTextValue with a tab number, and fp_CancelCP resets txtpnl to
' that same General value of 1. Close and New pass project state to the next page through Session
' keys, then redirect.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Math
Imports BQTimeLock
Imports ForceCommand
Partial Public Class Project_ProjectEdit
    Inherits BasePage

#Region " Variables / Public Structures "

#End Region

#Region " Control Methods "

    ''' -----------------------------------------------------------------------------
    '''    Procedure:	fp_ControlAttributes
    '''    Description:	Sets control events & attributes
    '''           Assume this is initialized on every postback.
    ''' -----------------------------------------------------------------------------
    Private Sub fp_ControlAttributes()
        'initialize control attributes
        'Setting the Onclick property of the buttons used to toggle the tabs.
        btnGeneral.Attributes.Add("onclick", "javascript: if(document.getElementById('lblID') != null)showPanel('pnlGeneralTab', 'btnGeneral', 'txtName');else showPanel('pnlGeneralTab', 'btnGeneral', 'txtCode');setTextValue('1');return false;")

        ' When this flag is not True, the onclick is removed instead of just not added, so no
        ' tab-switching handler from an earlier pass stays on the button.
        If (Session("AllowSetBillingInfo_Proj") = True) Then
            ' Tab numbers given to setTextValue are 1 General, 2 Billing, 3 Account, 4 Options, 5
            ' Templates and 7 Defaults; 6 is not used in this method.
            btnBilling.Attributes.Add("onclick", "javascript: showPanel('pnlBillingTab','btnBilling','mskRecurring');setTextValue('2');return false;")
        Else
            btnBilling.Attributes.Remove("onclick")
        End If

        If (Session("AccessToAccTab_Proj") = True) Then
            btnAccount.Attributes.Add("onclick", "javascript: showPanel('pnlAccountTab','btnAccount');setTextValue('3');return false;")
        Else
            btnAccount.Attributes.Remove("onclick")
        End If

        If (Session("AccessToDetailTab_Proj") = True) Then
            btnOptions.Attributes.Add("onclick", "javascript: showPanel('pnlOptionTab','btnOptions','txtProjPhase');setTextValue('4');return false;")
        Else
            btnOptions.Attributes.Remove("onclick")
        End If

        ' Templates and Defaults are wired with no permission check, unlike Billing, Account and
        ' Options above.
        btnTemplates.Attributes.Add("onclick", "javascript: showPanel('pnlTemplates','btnTemplates');setTextValue('5');return false;")
        btnDefaults.Attributes.Add("onclick", "javascript: showPanel('pnlDefaults','btnDefaults');setTextValue('7');return false;")

        lnkHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/Project_Details.htm',false); return false;")

        ' If the To-Do security setting is granted, a TasksNew popup opens for entry type Project
        ' and the current ProjectID; otherwise the click shows a permission alert titled with the
        ' custom project label.
        If (gf_GetSingleSecuritySetting(SecurityModuleID.ToDoTasks, 1)) Then
            ' Concatenating "" turns a missing ProjectID session value into an empty string before
            ' it is URL-escaped.
            lnkTasks.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../ToDo/TasksNew.aspx?EntryType=" & enTasksEntryType.Project & "&pLinkedrecordID=" + Uri.EscapeDataString(Session("ProjectID") & "") + "&pCalledFrom=Project','TasksNew','status=0,top=50,left=212,toolbar=0,height=650,scrollbars=0,resizable=0, width=825'); Nwnd.focus();  return false;")
        Else
            lnkTasks.Attributes.Add("onclick", "JavaScript:BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','You need a higher level of permissions to access this feature.'); return false;")
        End If

        ' The clone popup follows AllowAddNew_Proj here, and fp_CancelCP strips the handler again.
        If Session("AllowAddNew_Proj") = True Then
            lnkClone.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../Project/ProjectClone.aspx','ProjectClone','status=0,top=200,left=200,toolbar=0,height=750,scrollbars=0,resizable=0, width=1110');Nwnd.focus();return false;")
        ElseIf Session("AllowAddNew_Proj") = False Then
            lnkClone.Attributes.Remove("onclick")
        End If
        'Attach control attributes on runtime & page design
        Session("Pro_Zip") = gf_chkMask("Project", "Zip")
        ' The zip mask is stored in Session, then applied; if gf_SetMaskAttributes returns False,
        ' a checkPhoneFax keypress filter takes its place.
        If gf_SetMaskAttributes(txtZip, Session("Pro_Zip")) = False Then
            txtZip.Attributes.Add("onkeypress", "javascript:return checkPhoneFax(event)")
        End If
        ' Amount fields call Focused when entered and run their own recalculation script
        ' (SettelementAmt, laborAmt, expenseAmt) when left.
        txtProjectSettelementAmt.Attributes.Add("onfocus", "javascript:Focused(this)")
        txtProjectSettelementAmt.Attributes.Add("onblur", "javascript:SettelementAmt();")
        ' Changing the contract type sets skipWarning, the same flag that leaving txtName sets.
        cmbContractType.Attributes.Add("onchange", "javascript:skipWarning=true;")
        txtContractAmt.Attributes.Add("onfocus", "javascript:Focused(this)")
        txtLaborAmt.Attributes.Add("onfocus", "javascript:Focused(this)")
        txtExpAmt.Attributes.Add("onfocus", "javascript:Focused(this)")
        txtLaborAmt.Attributes.Add("onblur", "javascript:laborAmt();")
        txtExpAmt.Attributes.Add("onblur", "javascript:expenseAmt();")
        ' Code and phase only accept alphanumeric keystrokes, and CleanString runs again on blur
        ' to catch pasted text.
        txtCode.Attributes.Add("onblur", "javascript:CleanString(this);")
        txtCode.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event);")
        txtPhase.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtPhase.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event)")
        txtName.Attributes.Add("onblur", "javascript:CleanString(this),skipWarning=true;")
        txtStreet.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtStreet2.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtCity.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtState.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtCountry.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtOther1.Attributes.Add("onblur", "javascript:CleanString(this); ")
        txtOther2.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtOther3.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtOther4.Attributes.Add("onblur", "javascript:CleanString(this)")
        ' The memo uses CleanStringMemoNotes rather than CleanString, the cleaner used on the
        ' other free-text fields.
        txtMemo.Attributes.Add("onblur", "javascript:CleanStringMemoNotes(this)")
        txtProfileCode.Attributes.Add("onblur", "javascript:CleanString(this)")
        mskRetainerAmt.Attributes.Add("onfocus", "javascript:Focused(this)")
        mskRetainerAmt.Attributes.Add("onblur", "javascript:ValidRetainer(this)")
        mskRecurring.Attributes.Add("onfocus", "javascript:Focused(this)")
        ' Each rate field passes its own ID to RatesEdited, so one script can tell which field
        ' changed.
        mskRecurring.Attributes.Add("onblur", "javascript:RatesEdited('mskRecurring')")
        ' Retainage maximum and minimum retainer are rounded on blur to the global decimal count
        ' for amounts.
        txtRetainageMaxAmt.Attributes.Add("onblur", "javascript:EnforceNumberOfGlobalDecimals(this,'Amount',true);")
        txtMinRetainer.Attributes.Add("onblur", "javascript:EnforceNumberOfGlobalDecimals(this,'Amount',true);")
        txtInterestDays.Attributes.Add("onfocus", "javascript:Focused(this)")
        txtInterestDays.Attributes.Add("onblur", "javascript:RatesEdited('txtInterestDays')")
        txtInterestMonthly.Attributes.Add("onfocus", "javascript:Focused(this)")
        txtInterestMonthly.Attributes.Add("onblur", "javascript:RatesEdited('txtInterestMonthly')")
        MainServiceTax.Attributes.Add("onfocus", "javascript:Focused(this)")
        MainServiceTax.Attributes.Add("onblur", "javascript:RatesEdited('MainServiceTax')")
        MainExpenseTax.Attributes.Add("onfocus", "javascript:Focused(this)")
        MainExpenseTax.Attributes.Add("onblur", "javascript:RatesEdited('MainExpenseTax')")
        txtPhasePercent.Attributes.Add("onfocus", "javascript:Focused(this)")
        txtPhasePercent.Attributes.Add("onblur", "javascript:RatesEdited('txtPhasePercent')")
        txtPhaseDescription.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtOther5.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtOther6.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtOther7.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtLastInvNo.Attributes.Add("onKeyup", "javascript:NoOnly(this)")
        txtProjPercentComplete.Attributes.Add("onblur", "javascript:RatesEdited('txtProjPercentComplete');")
        ' These dropdowns get a hover tooltip from gf_SetDDLToolTip.
        cmbBudget.Attributes.Add("onmouseover", "javascript:gf_SetDDLToolTip(this)")
        ddlEstimate.Attributes.Add("onmouseover", "javascript:gf_SetDDLToolTip(this)")
        cmbDFS2.Attributes.Add("onmouseover", "javascript:gf_SetDDLToolTip(this)")
        cmbFS2.Attributes.Add("onmouseover", "javascript:gf_SetDDLToolTip(this)")
        cmbFSExp2.Attributes.Add("onmouseover", "javascript:gf_SetDDLToolTip(this)")
        ddlTriggerType.Attributes.Add("onmouseover", "javascript:gf_SetDDLToolTip(this)")
        ' The time stamp is formatted with the session's ShortDateTimePattern and inserted into
        ' txtMemo.
        memoTimeStamp.Attributes.Add("onclick", "javascript:insertTimeStamp('txtMemo','" & Session("ShortDateTimePattern") & "');")

        ' Level 4, from the query string or fs_projectLevel, blocks phase creation: the button
        ' shows an alert and the phase controls are disabled. And does not short-circuit here, but
        ' comparing an absent value to "4" is simply False.
        If (Request.Params("ProjectLevel") <> Nothing And Request.Params("ProjectLevel") = "4") Or fs_projectLevel = 4 Then
            btnCreatePhase.Attributes.Remove("onclick")
            btnCreatePhase.Attributes.Add("onclick", "javascript:BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','Creating Phase for this project is not allowed.');return false;")
            chkProjectIsPhase.Enabled = False
            txtProjPhase.Enabled = False
            lstProject.Enabled = False
            ' Removing href keeps lstProject from acting as a link while disabled.
            lstProject.Attributes.Remove("href")
        ElseIf (Request.Params("ProjectLevel") <> Nothing AndAlso CInt(Request.Params("ProjectLevel")) < 4) Or fs_projectLevel < 4 Then
            btnCreatePhase.Attributes.Remove("onclick")
            If Session("AllowAddNew_Proj") = True Then
                btnCreatePhase.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../Project/frmProjectPhase.aspx?ProjectID=" + Uri.EscapeDataString(lblID.Text) + "','ProjectPhase','status=0,top=230,left=250,toolbar=0,scrollbars=0,resizable=0,width=661,Height=500'); Nwnd.focus();return false;")
            End If
            chkProjectIsPhase.Enabled = True
            txtProjPhase.Enabled = True
            lstProject.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Clears the current project from Session and returns to the list page with the saved page
    ''' number, row and status filter.
    ''' </summary>
    Private Sub lnkClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkClose.Click
        Session("ProjectID") = ""
        Session("ProjectName") = ""
        Session("ViewBYAssign") = ""
        Session("TempTableProjectID") = Nothing
        ' Subtraction binds tighter than &, so RowIndexForSelection 5 sends rowIndex=4. A missing
        ' view-state value gives CInt 0 and sends -1.
        Response.Redirect("Project.aspx?CurrentPageNo=" & Me.ViewState.Item("CurrentPageNo") & "&rowIndex=" & CInt(Me.ViewState.Item("RowIndexForSelection")) - 1 & "&Status=" & cmbStatus.SelectedItem.Text.Trim())
    End Sub

    ''' <summary>
    ''' Drops dt, turns off scroll restoration and registers a LogoutNavigator call. The
    ''' type-and-key pair lets the script register only once per request.
    ''' </summary>
    Private Sub fp_NavigateToHome()
        dt = Nothing
        MaintainScrollPositionOnPostBack = False
        Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> LogoutNavigator(); </script>")
    End Sub

    ''' <summary>
    ''' Restores the page after a cancelled edit: all four main tab buttons are shown, Clone is
    ''' disabled and fp_ProcessControlData reloads the controls.
    ''' </summary>
    Public Sub fp_CancelCP()
        'Display all the Tabs on cancel
        'Setting the Billing & Account tab button visibility property.
        btnGeneral.Visible = True
        btnBilling.Visible = True
        btnAccount.Visible = True
        btnOptions.Visible = True

        ' Both disabling Clone and removing its onclick are needed, because fp_ControlAttributes
        ' may have attached a popup script to it.
        lnkClone.Enabled = False
        lnkClone.Attributes.Remove("onclick")

        ' New is enabled from the AllowAddNew_Proj session flag.
        lnkNew.Enabled = Session("AllowAddNew_Proj")
        fp_ProcessControlData(True, False, "", False)
        ' An empty ProjectMode means neither New nor edit mode.
        Session("ProjectMode") = ""
        ' These five key entry fields go back to a LightYellow background.
        txtCode.BackColor = System.Drawing.Color.LightYellow
        txtPhase.BackColor = System.Drawing.Color.LightYellow
        txtClientAjax.BackColor = System.Drawing.Color.LightYellow
        txtMangr.BackColor = System.Drawing.Color.LightYellow
        txtName.BackColor = System.Drawing.Color.LightYellow

        ' The financial and hours summary labels show "Refresh" instead of totals that may no
        ' longer match the reloaded data.
        lblNetLaborCost.Text = "Refresh"
        lblExtraLaborCost.Text = "Refresh"
        lblTotLbrCostAmt.Text = "Refresh"
        lblNetLaborBillAmt.Text = "Refresh"
        lblExtraLaborAmt.Text = "Refresh"
        lblTotLbrBillAmt.Text = "Refresh"
        lblNonReimbExpCost.Text = "Refresh"
        lblReimbExpCost.Text = "Refresh"
        lblTotExpCostAmt.Text = "Refresh"
        lblTotalCost.Text = "Refresh"
        lblTotExpBillAmt.Text = "Refresh"
        lblTotAmtBillable.Text = "Refresh"
        lblTotAmtBilled.Text = "Refresh"
        LblTotalAHours.Text = "Refresh"
        LblTotalBHours.Text = "Refresh"
        lblTotAmtPaid.Text = "Refresh"
        lblRetainerPaid.Text = "Refresh"
        lblTotalAmtOwed.Text = "Refresh"
        lblCliRetainerAvl.Text = "Refresh"
        lblProjRetainerAvl.Text = "Refresh"
        lblRetUsed.Text = "Refresh"
        lblEarnedValue.Text = "Refresh"
        lblEarnedValuePercent.Text = "Refresh"
        lblServiceAmtBilledToDt.Text = "Refresh"
        lblExpenseAmtBilledToDt.Text = "Refresh"
        lblBillAmt.Text = "Refresh"
        lblGrossBilled.Text = "Refresh"
        lblServicesUnBilled.Text = "Refresh"
        lblExtraServicesUnBilled.Text = "Refresh"
        lblTotalServicesUnBilled.Text = "Refresh"
        lblExpUnBilled.Text = "Refresh"
        lblExtraExpUnBilled.Text = "Refresh"
        lblTotalExpUnBilled.Text = "Refresh"
        lblTotalUnBilled.Text = "Refresh"
        ' 1 is the General tab number, matching setTextValue('1') on btnGeneral.
        txtpnl.Text = 1
        ' The contract amount's onchange handler is dropped when the edit is cancelled.
        txtContractAmt.Attributes.Remove("onchange")
    End Sub

    ''' <summary>
    ''' Switches to New mode and records it in ViewState before fp_EnableDisableControls sets up the
    ''' controls.
    ''' </summary>
    Private Sub lnkNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkNew.Click
        Session("ProjectMode") = "New"
        'Save state of operation
        Me.ViewState("ProjectOPMode") = Session("ProjectMode")
        'Set new controls state
        fp_EnableDisableControls()
        ' The redirect starts a fresh request, so Session("ProjectMode") is what carries New mode
        ' to ProjectEdit.aspx.
        Response.Redirect("ProjectEdit.aspx")
    End Sub

#End Region

End Class
