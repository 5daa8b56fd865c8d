' Prepares the project edit screen just before it is sent to the browser: it resets controls when
' a new project is started, attaches client-side JavaScript handlers to server controls, and
' answers whether the requested project is a phase or has phases. Page_PreRender runs after the
' postback event handlers, so the handlers it builds reflect the Session values and control states
' those handlers left behind, such as ProjectMode, the permission flags and the status dropdown.
' fp_ClickNew sets ProjectMode to "New"; PreRender later reads that mode together with the hidden
' field hdnSetFocus to decide which box gets focus. The two phase checks run count queries on the
' Project table through the session-held OleDb connection, keyed by the ProjectID request
' parameter.
Imports System.Data.OleDb
Imports BaseClass
Imports System.Drawing

Partial Public Class Project_ProjectEdit
    Inherits BasePage

    '\\ Resets the control status, clear old data from previous project
    Private Sub fp_ClickNew()
        fp_CancelCP()
        ' Gives the five starting entry boxes (code, phase, client, manager, name) a light yellow
        ' background so they stand out on a blank project.
        txtCode.BackColor = Color.LightYellow
        txtPhase.BackColor = Color.LightYellow
        txtClientAjax.BackColor = Color.LightYellow

        txtMangr.BackColor = Color.LightYellow
        txtName.BackColor = Color.LightYellow

        ' Hides the labels and the create-phase button that only make sense for an existing
        ' project, and shows the code and phase entry boxes instead.
        lblSelectedProject.Visible = False
        lblID.Visible = False
        lblProject.Visible = False
        btnCreatePhase.Visible = False
        lblProjCode.Visible = True
        txtPhase.Visible = True
        lblProjPhase.Visible = True
        txtCode.Visible = True
        ' The mode is read here before it is overwritten with "New" further down, so the
        ' attachments link stays visible only when the user was editing an existing project.
        If Session("ProjectMode") = "Edit" Then
            lnkAttachFiles.Visible = True
        Else
            lnkAttachFiles.Visible = False
        End If
        ' A missing session entry is Nothing, and CType of Nothing to Boolean gives False, so Save
        ' stays disabled unless the add-new permission is set.
        lnkSave.Enabled = CType(Session("AllowAddNew_Proj"), Boolean)
        fp_ProcessControlData(True, False, "", False)
        ' PreRender reads this value: when hdnSetFocus is 2 and the mode is "New", focus goes to
        ' txtCode.
        Session("ProjectMode") = "New"
        txtCode.Enabled = True ' Enabling Project Code for New project
        txtCode.Focus()
        lnkProjHistory.Enabled = CType(Session("Show_Proj_History"), Boolean)
        ' The add-client button is enabled only when the session flag compares equal to True; in
        ' every other case it is disabled.
        If Session("AllowAddNew_ClientProjScreen") = True Then
            cmdAddNewClient.Enabled = CType(Session("AllowAddNew_ClientProjScreen"), Boolean)
        Else
            cmdAddNewClient.Enabled = False
        End If

        ' The tax-exclusion and activity-code-rate checkboxes take their starting state from
        ' global settings, and the returned value is converted to Boolean when assigned to
        ' Checked.
        chkMSTExcServiceTax.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "MSTEXCLUDESERVICETAX", "0", False, "", False)
        chkMETExcExpenseTax.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "METEXCLUDEEXPENSESTAX", "0", False, "", False)
        chkACRateSwitch.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_USE_RATES_IN_ACTIVITY_CODES", "0", False, "", False)

        ' Shows the editable amount boxes and hides their hidden counterparts, so a new project
        ' starts with contract, labor and expense amounts that can be typed in.
        txtContractAmt.Visible = True
        txtContAmtHide.Visible = False
        txtLaborAmt.Visible = True
        txtLaborAmtHidden.Visible = False
        txtExpAmt.Visible = True
        txtExpAmtHidden.Visible = False

        ' The invoice links for time-entry and expense attachments are also seeded from global
        ' settings, the same way as the tax checkboxes.
        chkTElnkInv.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMBILLREV_LINK_TEATTACHMENTS", "0", False, "", False)
        chkELlnkInv.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMBILLREV_LINK_ELATTACHMENTS", "0", False, "", False)

    End Sub

    Private Sub lnkHelp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkHelp.Click
        ' Clearing the mode means that on this postback neither the "New" nor the "Edit" focus
        ' branch in PreRender applies.
        Session("ProjectMode") = ""
    End Sub

    ''' <summary>
    ''' Control attributes are kept in view state across postbacks, so an onclick added on an
    ''' earlier request stays until it is removed; that is why several branches below call Remove as
    ''' well as Add.
    ''' </summary>
    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        ' Each Browse button opens a template picker and passes the ID of the textbox that should
        ' receive the chosen file. The statement picker instead opens FolderList limited to rpt
        ' files under Reports.
        cmdBrowseInv.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtInvFile');")
        cmdBrowseJoint.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtJointFile');")
        cmdBrowseStat.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../FolderList.aspx?frm=Statements&txtBox=txtStatFile&RootFolder=Reports&FileType=rpt&SelMode=File&IsAbsolutePath=False','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        cmdBrowseMI.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtMIFile');")

        Dim ls_onclick As String
        ' The ProjectID is encoded for a JavaScript string because it is placed inside
        ' single-quoted literals in the budget, estimate and fee-schedule handlers further down.
        Dim ls_ProjectIDJs As String = System.Web.HttpUtility.JavaScriptStringEncode(Request.Params("ProjectID"))

        ' The two branches differ only in the flts flag, which passes the state of chkFilters to
        ' the client and manager list pop-ups and inline lists.
        If chkFilters.Checked Then
            ls_onclick = "javascript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=5&ReqObj=&reqtextbxName=txtClientAjax&flts=True','List_Form','status=0,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();"
            lnklistClient.Attributes.Add("href", ls_onclick)
            imgLstClient.Attributes.Add("onClick", "javascript:GetFullList('txtBx=5&ReqObj=&reqtextbxName=txtClientAjax&flts=True','divFullList','txtClientAjax');")
            ls_onclick = "javascript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=2&ReqObj=1&reqtextbxName=txtMangr&flts=True','List_Form','status=0,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();"
            listlinkMgr.Attributes.Add("href", ls_onclick)
            imgList.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=2&ReqObj=1&reqtextbxName=txtMangr&flts=True','divFullList','txtMangr'); ")
        Else
            ls_onclick = "javascript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=5&ReqObj=&reqtextbxName=txtClientAjax&flts=False','List_Form','status=0,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();"
            lnklistClient.Attributes.Add("href", ls_onclick)
            imgLstClient.Attributes.Add("onClick", "javascript:GetFullList('txtBx=5&ReqObj=&reqtextbxName=txtClientAjax&flts=false','divFullList','txtClientAjax');")
            ls_onclick = "javascript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=2&ReqObj=1&reqtextbxName=txtMangr&flts=False','List_Form','status=0,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();"
            listlinkMgr.Attributes.Add("href", ls_onclick)
            imgList.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=2&ReqObj=1&reqtextbxName=txtMangr&flts=false','divFullList','txtMangr'); ")
        End If

        ' Each keystroke empties the box if it contains '[', asks Proj_Engine.aspx for matching
        ' managers, and writes 4 to hdnSetFocus. If a postback follows, PreRender sees 4 and moves
        ' focus to cmbContractType.
        txtMangr.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/Proj_Engine.aspx?','ManagerData',false);skipWarning=true;document.getElementById('hdnSetFocus').value =4;")
        txtMangr.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtMangr');document.getElementById('cmbContractType').focus();")
        txtMangr.Attributes.Add("autocomplete", "off")

        ' The client box works the same way but writes 3, so after a postback PreRender moves
        ' focus to the manager box.
        txtClientAjax.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/Proj_Engine.aspx?','ClientData',true);skipWarning=true;document.getElementById('hdnSetFocus').value =3;")
        txtClientAjax.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtClientAjax')")
        txtClientAjax.Attributes.Add("autocomplete", "off")
        ' On focus, the current client text is saved in hdnOldClient so the value from before
        ' editing is still available once onchange calls trackProjectchange.
        txtClientAjax.Attributes.Add("onfocus", "javascript:document.getElementById('hdnOldClient').value =document.getElementById('txtClientAjax').value;")
        txtClientAjax.Attributes.Add("onchange", "javascript:trackProjectchange('Client')")
        txtProjPhase.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../TimeExpense/Script/Proj_Engine.aspx?','ProjPhaseData',true);")
        txtProjPhase.Attributes.Add("autocomplete", "off")
        txtProjPhase.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtProjPhase');")

        ' If the session flag is missing, concatenating Nothing adds an empty string, so the URL
        ' ends with SkipEmployeeControl=.
        lstProject.Attributes.Add("href", "javascript:GetFullList('txtBx=17&ReqObj=&reqtextbxName=txtProjPhase&flts=False&SkipEmployeeControl=" & Session("giProject_SkipEmployeeControl") & "','divFullList','txtProjPhase');")
        ' Each add-new button opens its form in a pop-up and returns false, which cancels the
        ' button's own postback.
        cmdAddNewClient.Attributes.Add("onclick", "javascript:skipWarning=true;var Nwnd= window.open('../Project/ProjectAddNewClient.aspx','ProjectAddNewClient','status=0,top=300,left=200,toolbar=0,height=450,scrollbars=0,resizable=1, width=450');Nwnd.focus();return false;")
        cmdAddNewSFS.Attributes.Add("onclick", "javascript:skipWarning=true;var Nwnd= window.open('../FeeSchedule/ServiceFeeSchedule.aspx?frmprj=projectadd','ProjectAddNewFeeSchedule','status=0,top=100,left=200,toolbar=0,height=700,scrollbars=0,resizable=1, width=950');Nwnd.focus();return false;")
        cmdAddNewEFS.Attributes.Add("onclick", "javascript:skipWarning=true;var Nwnd= window.open('../FeeSchedule/ExpenseFeeSchedule.aspx?frmprj=projectadd','ProjectAddNewExpenseFeeSchedule','status=0,top=100,left=200,toolbar=0,height=700,scrollbars=0,resizable=1, width=950');Nwnd.focus();return false;")
        cmdAddNewBudget.Attributes.Add("onclick", "javascript:skipWarning=true;var Nwnd= window.open('../Budget/Budget.aspx?frmprj=projectadd','ProjectAddNewBudget','status=0,top=100,left=200,toolbar=0,height=700,scrollbars=0,resizable=1, width=950');Nwnd.focus();return false;")
        cmdAddNewEstimate.Attributes.Add("onclick", "javascript:skipWarning=true;var Nwnd= window.open('../Estimate/Estimate.aspx?frmprj=projectadd','ProjectAddNewEstimate','status=0,top=100,left=200,toolbar=0,height=700,scrollbars=0,resizable=1, width=950');Nwnd.focus();return false;")
        ' ProjectID is URL-escaped before it goes into the billing schedule query string; when it
        ' is absent, an empty value is sent.
        imgBillingSchedule.Attributes.Add("onclick", "javascript:skipWaring=true;var Nwnd=window.open('../Billing/BillingSchedule.aspx?FromProjects=true&ProjectID=" & If(Request.Params("ProjectID") IsNot Nothing, System.Uri.EscapeDataString(Request.Params("ProjectID")), "") & "','BillingScheduleLink','status=0,top=220,left=180,toolbar=0,height=670,scrollbars=0,resizable=0, width=950');Nwnd.focus();return false;")


        ' When history is not allowed, the onclick is removed as well as the link being disabled,
        ' so a handler added on an earlier request cannot remain in view state.
        If Session("Show_Proj_History") = True Then
            lnkProjHistory.Enabled = True
            ' The project ID label and the name box are URL-escaped separately, so spaces or
            ' ampersands in a name cannot break the query string.
            lnkProjHistory.Attributes.Add("onclick", "javascript:openProjectHistory('ProjectHistory.aspx?ProjectHistoryID=" & System.Uri.EscapeDataString(lblID.Text.Trim()) & "&ProjectName=" & System.Uri.EscapeDataString(txtName.Text.Trim()) & "');return false;")
        Else
            lnkProjHistory.Enabled = False
            lnkProjHistory.Attributes.Remove("onclick")
        End If


        ' The assign-tab setting is read per user (gs_UserID is passed in). A value of "0" hides
        ' the link and drops its handler.
        If gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "SHOW_PROJECT_ASSIGN_TAB", "0", True, Session("gs_UserID"), False) = "0" Then
            lnkAssign.Attributes.Remove("onclick")
            lnkAssign.Visible = False
        Else
            lnkAssign.Attributes.Add("onclick", "Javascript:window.location='../Project/ProjectControl.aspx?pSViewBY=pPC&pReturnFrom=pProject';return false;")
        End If

        ' Numeric validation runs on each keystroke; the fixed-fee box also reformats its value on
        ' blur using the configured number of decimal places for rates.
        txtRetainage.Attributes.Add("onkeyup", "javascript:IsNumeric2(txtRetainage)")
        txtRetainageMaxAmt.Attributes.Add("onkeyup", "javascript:IsNumeric2(txtRetainage)")

        txtFixedFee.Attributes.Add("onkeyup", "javascript:IsNumeric2(this)")
        txtFixedFee.Attributes.Add("onblur", "javascript:RatesEdited('txtFixedFee','" & gs_DecimalPlacesForRates & "');")

        txtFixedFeePercentage.Attributes.Add("onkeyup", "javascript:IsNumeric2(this)")

        ' For a project with phases, changes to address or interest fields ask whether the change
        ' should apply to every phase. The number argument identifies the field: 0 to 5 for the
        ' address parts, 11 and 12 for the interest fields.
        If fb_HasProjectPhases = True Then
            txtStreet.Attributes.Add("onchange", "javascript:return chkProAddrsss(this,0,'Would you like to change in Address to be applied to all the phases of this project?'); ")
            txtStreet2.Attributes.Add("onchange", "javascript:return chkProAddrsss(this,1,'Would you like to change in Address to be applied to all the phases of this project?')")
            txtCity.Attributes.Add("onchange", "javascript:return chkProAddrsss(this,2,'Would you like to change in Address to be applied to all the phases of this project?')")
            txtState.Attributes.Add("onchange", "javascript:return chkProAddrsss(this,3,'Would you like to change in Address to be applied to all the phases of this project?')")
            txtZip.Attributes.Add("onchange", "javascript:return chkProAddrsss(this,4,'Would you like to change in Address to be applied to all the phases of this project?')")
            txtCountry.Attributes.Add("onchange", "javascript:return chkProAddrsss(this,5,'Would you like to change in Address to be applied to all the phases of this project?')")
            txtInterestMonthly.Attributes.Add("onchange", "javascript:return chkProAddrsss(this,11,'Would you like to change in Interest rate to be applied to all the phases of this project')")
            txtInterestDays.Attributes.Add("onchange", "javascript:return chkProAddrsss(this,12,'Would you like to change in Interest rate to be applied to all the phases of this project')")
        End If

        ' Each report-template box checks its paired type dropdown through chkAutoChk when it
        ' gains or loses focus.
        txtMIFile.Attributes.Add("onfocus", "javascript:chkAutoChk(this,ddMIType)")
        txtMIFile.Attributes.Add("onblur", "javascript:chkAutoChk(this,ddMIType)")
        txtStatFile.Attributes.Add("onfocus", "javascript:chkAutoChk(this,ddStatType)")
        txtStatFile.Attributes.Add("onblur", "javascript:chkAutoChk(this,ddStatType)")
        txtJointFile.Attributes.Add("onfocus", "javascript:chkAutoChk(this,ddJointType)")
        txtJointFile.Attributes.Add("onblur", "javascript:chkAutoChk(this,ddJointType)")
        txtInvFile.Attributes.Add("onfocus", "javascript:chkAutoChk(this,ddInvType)")
        txtInvFile.Attributes.Add("onblur", "javascript:chkAutoChk(this,ddInvType)")


        ' Focus is chosen from the marker written by the client-side keyup handlers. For example,
        ' 3 means a client was just typed, so focus goes to the manager box. A value of 2 picks
        ' the code box or the name box depending on the mode.
        If hdnSetFocus.Value = 3 Then
            txtMangr.Focus()
        ElseIf hdnSetFocus.Value = 4 Then
            cmbContractType.Focus()
        ElseIf hdnSetFocus.Value = 2 Then
            If Session("ProjectMode") = "New" Then
                txtCode.Focus()
            ElseIf Session("ProjectMode") = "Edit" Then
                txtName.Focus()
            End If

        End If
        ' The marker is reset to 1, which matches none of the branches above, so a later postback
        ' does not move focus unless a handler sets the marker again.
        hdnSetFocus.Value = 1


        txtDefaultGroup.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../TimeExpense/Script/Proj_Engine.aspx?','ProjGroupData',true);")
        txtDefaultGroup.Attributes.Add("autocomplete", "off")
        txtDefaultGroup.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtDefaultGroup');")
        lstGpID.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=9&ReqObj=0&reqtextbxName=txtDefaultGroup&flts=True','divFullList','txtDefaultGroup');")
        ' Every keystroke in the group filter box causes a full postback.
        txtProjGrp.Attributes.Add("onkeyup", "javascript: __doPostBack('txtProjGrp','');")

        ' With phases, changes to status, invoice numbering or contract amount call
        ' fillProPhaseStatus, and Save runs chkProPhaseStatus. Without phases, those handlers are
        ' removed, and Save runs DoConfirm and then confirmPOClientUpdate.
        If fb_HasProjectPhases = True Then
            cmbStatus.Attributes.Add("onchange", "javascript:fillProPhaseStatus(this);")
            ' On focus, the status dropdown calls fp_getPrvPrjPhaseStatus before onchange fires.
            cmbStatus.Attributes.Add("onfocus", "javascript:fp_getPrvPrjPhaseStatus(this);")
            chkCustInvoiceNo.Attributes.Add("onclick", "javascript:fillProPhaseStatus(this);")
            txtLastInvNo.Attributes.Add("onchange", "javascript:fillProPhaseStatus(this);")
            txtLastInvNoPrefix.Attributes.Add("onchange", "javascript:fillProPhaseStatus(this);")
            txtLastInvNoSuffix.Attributes.Add("onchange", "javascript:fillProPhaseStatus(this);")
            lnkSave.Attributes.Add("onclick", "javascript:chkProPhaseStatus(); ")
            txtContractAmt.Attributes.Add("onchange", "javascript:contractAmt();fillProPhaseStatus(this);")

        Else
            chkCustInvoiceNo.Attributes.Remove("onclick")
            txtLastInvNo.Attributes.Remove("onchange")
            txtLastInvNoPrefix.Attributes.Remove("onchange")
            txtLastInvNoSuffix.Attributes.Remove("onchange")
            lnkSave.Attributes.Remove("onclick")
            lnkSave.Attributes.Add("onclick", "javascript:DoConfirm('chkProjectIsPhase','txtPhasePercent','cmbContractType');confirmPOClientUpdate();")
            txtContractAmt.Attributes.Remove("onchange")
            txtContractAmt.Attributes.Add("onchange", "javascript:contractAmt();")

        End If


        ' When the group-update flag is missing from the session, the group controls are left as
        ' they already are. Only an explicit True or False changes them.
        If Session("AllowGroupUpdate_Proj") IsNot Nothing Then

            If Session("AllowGroupUpdate_Proj") = True Then
                txtDefaultGroup.Enabled = True
                lstGpID.Enabled = True
                txtProjGrp.Enabled = True
                lstGroups.Enabled = True
                ' The panel-toggle script first clears txtProjGrp and then shows the panel, using
                ' the panel's server ID.
                imgGroups.Attributes.Add("onclick", "javascript:document.getElementById('txtProjGrp').value='';gf_showHidePannel('" _
                                         & PnlProjectGroups.ID & "','200','92')")
            Else
                txtDefaultGroup.Enabled = False
                lstGpID.Enabled = False
                txtProjGrp.Enabled = False
                lstGroups.Enabled = False
                ' When updates are not allowed, the onclick handlers are removed from the image
                ' and from the list link, because disabling alone would not remove handlers kept
                ' in view state.
                imgGroups.Attributes.Remove("onclick")
                lstGpID.Attributes.Remove("onclick")
            End If
        End If

        ' The custom field list is built and rendered again on every request.
        Call objCustomUIProject.CreateCustomList(False)
        Call objCustomUIProject.RenderCustomFields("")

        ' After next/previous navigation, the journal uses the ID shown in lblID instead of the
        ' ProjectID from the query string.
        If fb_FromNextPrevious = True Then
            lnkViewjournal.Attributes.Add("onClick", "javascript:var Nwnd=window.open('../Project/ProjectJournal.aspx?jProjectID=" & System.Uri.EscapeDataString(lblID.Text) & "&ViewBy=4','ProjectJournal','status=0,top=50,left=50,toolbar=0,width=980,height=650,scrollbars=0,resizable=0');  Nwnd.focus(); return false;")
        Else
            lnkViewjournal.Attributes.Add("onClick", "javascript:var Nwnd=window.open('../Project/ProjectJournal.aspx?jProjectID=" & If(Request.Params("ProjectID") IsNot Nothing, System.Uri.EscapeDataString(Request.Params("ProjectID")), "") & "&ViewBy=4','ProjectJournal','status=0,top=50,left=50,toolbar=0,width=980,height=650,scrollbars=0,resizable=0');  Nwnd.focus(); return false;")
        End If

        ' These handlers use the JavaScript-encoded ID from the top of the method, so quotes in
        ' the ID cannot end the string literal early.
        lnkBudget.Attributes.Add("onclick", "javascript:projectToBuget('" & ls_ProjectIDJs & "'); return false;")
        lnkEstimate.Attributes.Add("onclick", "javascript:projectToEstimate('" & ls_ProjectIDJs & "'); return false;")
        lnkSFS.Attributes.Add("onclick", "javascript:projectToSFS('" & ls_ProjectIDJs & "'); return false;")
        lnkEFS.Attributes.Add("onclick", "javascript:projectToEFS('" & ls_ProjectIDJs & "'); return false;")

        ' A project with status "Main" hides the per-project budget and estimate links and
        ' selectors, shows the cumulative links instead, and then limits the phase information
        ' shown.
        If cmbStatus.Text = "Main" Then
            lnkBudget.Visible = False
            lnkEstimate.Visible = False
            cmbBudget.Visible = False
            ddlEstimate.Visible = False
            lnkViewCumulativeBudget.Visible = True
            lnkViewCumulativeEstimate.Visible = True
            lnkViewCumulativeBudget.Attributes.Add("onclick", "javascript:projectToBuget('" & ls_ProjectIDJs & "'); return false;")
            lnkViewCumulativeEstimate.Attributes.Add("onclick", "javascript:projectToEstimate('" & ls_ProjectIDJs & "'); return false;")
            fp_RestrictPhaseInfoForMainProjs()
        Else
            lnkBudget.Visible = True
            lnkEstimate.Visible = True
            cmbBudget.Visible = True
            ddlEstimate.Visible = True
            lnkViewCumulativeBudget.Visible = False
            lnkViewCumulativeEstimate.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the requested ProjectID matches a row whose ProjectIsPhase is -1 (the
    ''' stored true value). A missing request parameter counts as zero, so the result is False.
    ''' </summary>
    Private Function fp_IsPhase(Optional ByVal projectID As String = "") As Boolean
        'Checks whether the project is a phase or not

        Dim ls_PhaseCount As String = String.Empty

        If Request.Params("ProjectID") IsNot Nothing Then
            ' Single quotes in the ID are doubled before the ID is placed inside the SQL string
            ' literal.
            ls_PhaseCount = gf_ExecuteQueryScalar("SELECT Count(ProjectID) FROM Project WHERE ProjectID = '" & Request.Params("ProjectID").ToString.Trim.Replace("'", "''") & "' AND ProjectIsPhase = -1;", CType(Session("cnGlobal"), OleDbConnection))
        Else
            ls_PhaseCount = "0"
        End If
        ' An empty scalar result is treated as "0" so that CInt below receives a number.
        If ls_PhaseCount = String.Empty Then
            ls_PhaseCount = "0"
        End If
        If CInt(ls_PhaseCount) > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Counts rows whose ParentProjectID is the requested ProjectID and whose ProjectIsPhase is -1.
    ''' Any count above zero returns True; a missing ID or an empty result returns False.
    ''' </summary>
    Private Function fp_HasPhases() As Boolean
        'Checks whether project has phases

        Dim ls_PhaseCount As String = String.Empty

        If Request.Params("ProjectID") IsNot Nothing Then
            ls_PhaseCount = gf_ExecuteQueryScalar("SELECT Count(ProjectID) FROM Project WHERE ParentProjectID = '" & Request.Params("ProjectID").ToString.Trim.Replace("'", "''") & "' AND ProjectIsPhase = -1;", CType(Session("cnGlobal"), OleDbConnection))
        Else
            ls_PhaseCount = "0"
        End If

        If ls_PhaseCount = String.Empty Then ls_PhaseCount = "0"
        If CInt(ls_PhaseCount) > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

End Class
