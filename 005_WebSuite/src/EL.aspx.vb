' Prepares an expense entry screen just before it renders. The view selector decides which input
' box holds the person (employee or vendor) and which holds the project. Restricted users get the
' person box locked to their own ID. Client-side handlers are then built from the boxes' final
' values and from permission flags kept in Session and ViewState. The order matters: locking comes
' first, then the ID strings are taken, then the handlers, labels and visibility are set, and the
' edit-enable rules are applied last.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Data.OleDb
Imports System.Data
Imports System.Web


Partial Public Class EL1
    Inherits BasePage
    Implements System.Web.UI.ICallbackEventHandler





    ''' <summary>
    ''' PreRender runs after postback event handlers, so the text boxes and checkboxes read here
    ''' already hold their final values for this request.
    ''' </summary>
    Protected Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender


        Dim lsEmpID1 As String, lsEmpID2 As String

        ' View 1 puts a project in the first box (see the labels set below). The project-control
        ' flag is recomputed only when that box is non-empty; otherwise the earlier Session value
        ' carries over.
        If (cmbViewBy.SelectedIndex = 1) Then
            If (Not txtEmpProj.Text = "") Then
                Session("UseProjectCtrl") = gf_IsProjectControlON(txtEmpProj.Text.Trim, CType(Session("cnGlobal"), OleDbConnection))
            End If
            chkMatchByName.Visible = False
        Else
            chkMatchByName.Visible = True
        End If
        ' Everything in this block applies only to a non-empty user ID other than SUPERVISOR.
        If Session("gs_UserID") <> "" And Session("gs_UserID").ToString.ToUpper <> "SUPERVISOR" Then
            ' Without read-all rights, and unless the user is an employee manager, the box holding
            ' the person is filled with the user's own ID and made read-only. Its list button is
            ' hidden, while the other box stays editable.
            If Session("giELReadAllEmpData") = False Then
                ' Employee managers skip the locking but still reach the project-control refresh
                ' below.
                If Session("gi_ELAllow_RUD_EmpMNGR") = True Then GoTo lblSkipForEmpMngr

                ' Views 0 and 2 keep the person in the first box; view 1 keeps it in the second.
                If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
                    txtEmpProj.Text = Session("gs_UserID")
                    ' A vendor login in view 0, or a non-vendor login in view 2, gets an empty
                    ' locked box instead of its ID, so the ID is filled only in the view matching
                    ' the login type.
                    If (cmbViewBy.SelectedIndex = 0 And Session("gs_IsLoggedInUserVendor") = True) Then
                        txtEmpProj.Text = ""
                    ElseIf (cmbViewBy.SelectedIndex = 2 And Session("gs_IsLoggedInUserVendor") = False) Then
                        txtEmpProj.Text = ""
                    End If
                    txtEmpProj.ReadOnly = True
                    lstcmbEmp1.Visible = False
                    txtEmpProj2.ReadOnly = False
                    lstcmbEmp2.Visible = True
                Else
                    txtEmpProj2.Text = Session("gs_UserID")
                    txtEmpProj2.ReadOnly = True
                    lstcmbEmp2.Visible = False
                    txtEmpProj.ReadOnly = False
                    lstcmbEmp1.Visible = True
                End If

            End If
lblSkipForEmpMngr:
            ' Only restricted users reach this point. When project control is on, the project
            ' box's text-changed handler is run again here.
            If Not Session("UseProjectCtrl") Is Nothing Then
                If (Session("UseProjectCtrl") = True) Then
                    txtEmpProj_TextChanged(txtEmpProj, Nothing)
                End If
            End If
        End If


        ' lsEmpID1 always ends up as the person-side ID and lsEmpID2 as the project-side ID,
        ' whichever box holds them. Example: view 1 with txtEmpProj "P100" and txtEmpProj2 "E7"
        ' gives lsEmpID1 "E7" and lsEmpID2 "P100".
        lsEmpID1 = String.Empty
        lsEmpID2 = String.Empty

        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            lsEmpID1 = txtEmpProj.Text
            lsEmpID2 = txtEmpProj2.Text
        Else
            lsEmpID1 = txtEmpProj2.Text
            lsEmpID2 = txtEmpProj.Text
        End If

        ' Each view sets both labels from Session custom labels and builds the two list-button
        ' handlers. Their query strings carry the view index, permission flags, both IDs
        ' (URI-escaped), the project-control flag and the filter checkbox. SkipEmployeeControl is
        ' added only to the button of the box holding the project, which is the second box in
        ' views 0 and 2 and the first in view 1.
        If cmbViewBy.SelectedIndex = 0 Then
            lblEmpProj.Text = Session("gs_Employee_CusLabels_0") & ":"
            lblEmpProj2.Text = Session("gs_Project_CusLabels_0") & ":"
            lstcmbEmp1.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('frm=el&txtBx=1&ReqObj=" & cmbViewBy.SelectedIndex & "&EmpMNGR=" & Session("gi_ELAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & Session("giELReadAllEmpData") & "&cEID=" & Uri.EscapeDataString(lsEmpID1) & "&CRul=True" & "&cPID=" & Uri.EscapeDataString(lsEmpID2) & "&PC=" & Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj&flts=" & chkFilters.Checked & "&ProjMngr=" & Session("gi_ELAllow_RUD_ProjMgrOnly") & "','divFullList','txtEmpProj')")
            lstcmbEmp2.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('frm=el&txtBx=2&ReqObj=" & cmbViewBy.SelectedIndex & "&EmpMNGR=" & Session("gi_ELAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & Session("giELReadAllEmpData") & "&cEID=" & Uri.EscapeDataString(lsEmpID1) & "&CRul=True" & "&cPID=" & Uri.EscapeDataString(lsEmpID2) & "&PC=" & Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj2&flts=" & chkFilters.Checked & "&SkipEmployeeControl=" & Session("giEL_SkipEmployeeControl") & "&ProjMngr=" & Session("gi_ELAllow_RUD_ProjMgrOnly") & "','divFullList','txtEmpProj2');")
        ElseIf cmbViewBy.SelectedIndex = 1 Then
            lblEmpProj.Text = Session("gs_Project_CusLabels_0") & ":"
            lblEmpProj2.Text = Session("gs_Employee_CusLabels_0") & "/" & Session("VNDRCustonLabel") & ":"
            lstcmbEmp1.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('frm=el&txtBx=1&ReqObj=" & cmbViewBy.SelectedIndex & "&EmpMNGR=" & Session("gi_ELAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & Session("giELReadAllEmpData") & "&cEID=" & Uri.EscapeDataString(lsEmpID1) & "&CRul=True" & "&cPID=" & Uri.EscapeDataString(lsEmpID2) & "&PC=" & Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj&flts=" & chkFilters.Checked & "&SkipEmployeeControl=" & Session("giEL_SkipEmployeeControl") & "&ProjMngr=" & Session("gi_ELAllow_RUD_ProjMgrOnly") & "','divFullList','txtEmpProj')")
            lstcmbEmp2.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('frm=el&txtBx=2&ReqObj=" & cmbViewBy.SelectedIndex & "&EmpMNGR=" & Session("gi_ELAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & Session("giELReadAllEmpData") & "&cEID=" & Uri.EscapeDataString(lsEmpID1) & "&CRul=True" & "&cPID=" & Uri.EscapeDataString(lsEmpID2) & "&PC=" & Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj2&flts=" & chkFilters.Checked & "&ProjMngr=" & Session("gi_ELAllow_RUD_ProjMgrOnly") & "','divFullList','txtEmpProj2',false);")
        ElseIf cmbViewBy.SelectedIndex = 2 Then
            lblEmpProj.Text = Session("VNDRCustonLabel") & ":"
            lblEmpProj2.Text = Session("gs_Project_CusLabels_0") & ":"
            lstcmbEmp1.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('frm=el&txtBx=1&ReqObj=" & cmbViewBy.SelectedIndex & "&EmpMNGR=" & Session("gi_ELAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & Session("giELReadAllEmpData") & "&cEID=" & Uri.EscapeDataString(lsEmpID1) & "&CRul=True" & "&cPID=" & Uri.EscapeDataString(lsEmpID2) & "&PC=" & Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj&flts=" & chkFilters.Checked & "&ProjMngr=" & Session("gi_ELAllow_RUD_ProjMgrOnly") & "','divFullList','txtEmpProj')")
            lstcmbEmp2.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('frm=el&txtBx=2&ReqObj=" & cmbViewBy.SelectedIndex & "&EmpMNGR=" & Session("gi_ELAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & Session("giELReadAllEmpData") & "&cEID=" & Uri.EscapeDataString(lsEmpID1) & "&CRul=True" & "&cPID=" & Uri.EscapeDataString(lsEmpID2) & "&PC=" & Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj2&flts=" & chkFilters.Checked & "&SkipEmployeeControl=" & Session("giEL_SkipEmployeeControl") & "&ProjMngr=" & Session("gi_ELAllow_RUD_ProjMgrOnly") & "','divFullList','txtEmpProj2');")
        End If
        ' The handler is added first and then removed, so a record linked to AP, or one whose
        ' hidden billed field is "True", renders with no list button action on the second box.
        If (ViewState("ELLinkedToAP") = True Or (hdnisBilledSelected.Value = "True")) Then
            lstcmbEmp2.Attributes.Remove("onclick")
        End If
        ' The expense list passes SkipEmployeeControl and PConEcSecurity but no CRul flag. It is
        ' stripped under the same AP/billed condition just below.
        lstExpense.Attributes.Add("onclick", "javascript:skipWarning=true;SwapListMatch(this);GetFullList('frm=el&txtBx=4&ReqObj=" & cmbViewBy.SelectedIndex & "&EmpMNGR=" & Session("gi_ELAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & Session("giELReadAllEmpData") & "&cEID=" & Uri.EscapeDataString(lsEmpID1) & "&cPID=" & Uri.EscapeDataString(lsEmpID2) & "&PC=" & Session("UseProjectCtrl") & "&reqtextbxName=txtExpense&flts=" & chkFilters.Checked & "&SkipEmployeeControl=" & Session("giEL_SkipEmployeeControl") & "&PConEcSecurity=" & Session("giEL_ApplyPConEC") & "','divFullList','txtExpense');")

        If (ViewState("ELLinkedToAP") = True Or (hdnisBilledSelected.Value = "True")) Then
            lstExpense.Attributes.Remove("onclick")
        End If
        ' The account lists use a fixed ReqObj=0 and pass no IDs, so they behave the same in every
        ' view and are never stripped.
        lstIncomeAccount.Attributes.Add("onclick", "javascript:skipWarning=true;SwapListMatch(this);GetFullList('frm=el&txtBx=TEELIncomeExpenseAccountID&ReqObj=0&reqtextbxName=txtIncomeAccount&flts=false&checkAccountDisplayType=true','divFullList','txtIncomeAccount');")
        lstExpenseAccount.Attributes.Add("onclick", "javascript:skipWarning=true;SwapListMatch(this);GetFullList('frm=el&txtBx=TEELIncomeExpenseAccountID&ReqObj=0&reqtextbxName=txtExpenseAccount&flts=false&checkAccountDisplayType=true','divFullList','txtExpenseAccount');")
        ' The class list also passes the hidden field name hdnClassID and a trailing 1, unlike the
        ' other lists.
        lstClass.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('frm=tc1&txtBx=TEELClass&ReqObj=0&reqtextbxName=txtClass&flts=false','divFullList','txtClass',false,'hdnClassID',1);")
        If (ViewState("ELLinkedToAP") = True Or (hdnisBilledSelected.Value = "True")) Then
            lstClass.Attributes.Remove("onclick")
        End If
        ' The blur handlers embed the server-side cost, markup, units and tax rate as they are at
        ' render time. JavaScriptStringEncode keeps quotes in those values from breaking the
        ' string literals. The keydown handlers move focus along units, then foreign cost, then
        ' markup, then txtchgAmt.
        txtUnits.Attributes.Add("onblur", "javascript:fp_SaveActualValues(this);CheckOverFlow(this);calcAmount(this,'" & HttpUtility.JavaScriptStringEncode(txtCost.Text) & "','" & HttpUtility.JavaScriptStringEncode(txtMU.Text) & "','" & HttpUtility.JavaScriptStringEncode(txtUnits.Text) & "','" & HttpUtility.JavaScriptStringEncode(txtELPurchaseTaxRate.Text) & "',1,false);javascript:getControlUnitsSummary(this);CalculateELForeignAmount('False');")
        txtUnits.Attributes.Add("onkeydown", "javascript:FocusOnTabOut('txtForeignCost',event);")
        txtUnits.Attributes.Add("onfocus", "javascript:document.getElementById('txtUnits').select();")
        txtForeignCost.Attributes.Add("onblur", "javascript:fp_SaveActualValues(this);CheckOverFlow(this);javascript:calcAmount(this,'" & HttpUtility.JavaScriptStringEncode(txtCost.Text) & "','" & HttpUtility.JavaScriptStringEncode(txtMU.Text) & "','" & HttpUtility.JavaScriptStringEncode(txtUnits.Text) & "','" & HttpUtility.JavaScriptStringEncode(txtELPurchaseTaxRate.Text) & "',1,false);CalculateELForeignAmount('False');")
        txtForeignCost.Attributes.Add("onkeydown", "javascript:FocusOnTabOut('txtMU',event);")
        ' Selection of the foreign cost text is delayed by 50 ms through setTimeout before the
        ' actual cost is shown.
        txtForeignCost.Attributes.Add("onfocus", "javascript: window.setTimeout(function() {document.getElementById('txtForeignCost').select();},50);ShowActualCostOnFocus(this,true,'hdnActualForeignCost');")
        txtMU.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtMU.Attributes.Add("onblur", "javascript:fp_SaveActualValues(this);calcAmount(this,'" & HttpUtility.JavaScriptStringEncode(txtCost.Text) & "','" & HttpUtility.JavaScriptStringEncode(txtMU.Text) & "','" & HttpUtility.JavaScriptStringEncode(txtUnits.Text) & "','" & HttpUtility.JavaScriptStringEncode(txtELPurchaseTaxRate.Text) & "',1,false);")
        txtMU.Attributes.Add("onkeydown", "javascript:FocusOnTabOut('txtchgAmt',event);")
        txtMU.Attributes.Add("onfocus", "javascript:document.getElementById('txtMU').select();")

        ' The tax rate box accepts currency symbols on keypress, unlike the markup box, which is
        ' limited by NumericOnly.
        txtELPurchaseTaxRate.Attributes.Add("onkeypress", "javascript:return NumericWithCurrencySymbol(event);")
        txtELPurchaseTaxRate.Attributes.Add("onfocus", "javascript:Focused(this);")
        txtELPurchaseTaxRate.Attributes.Add("onblur", "javascript:fp_SaveActualValues(this);CheckOverFlow(this);calcAmount(this,'" & HttpUtility.JavaScriptStringEncode(txtCost.Text) & "','" & HttpUtility.JavaScriptStringEncode(txtMU.Text) & "','" & HttpUtility.JavaScriptStringEncode(txtUnits.Text) & "','" & HttpUtility.JavaScriptStringEncode(txtELPurchaseTaxRate.Text) & "',1,false);CalculateELForeignAmount('False');")
        ' The currency multiplier passes literal zeros instead of the current field values, and
        ' then recalculates the foreign amount.
        txtCurrencyMultiplier.Attributes.Add("onblur", "javascript:fp_SaveActualValues(this);calcAmount(this,0, 0, 0, 0, 1,false);CalculateELForeignAmount('False');")

        txtCurrencyMultiplier.Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")

        ' Markup is hidden through both display and visibility, and both are restored when shown.
        If Session("gi_ELShowMarkup") = False Then
            lblmu.Visible = False
            txtMU.Style.Add("display", "none")
            txtMU.Style.Add("visibility", "hidden")
        Else
            lblmu.Visible = True
            txtMU.Style.Add("display", "block")
            txtMU.Style.Add("visibility", "visible")
        End If
        ' Grid column 9 is toggled together with the cost label and cost boxes.
        If Session("gi_ELShowCost") = False Then
            gridEL.Columns(9).Visible = False
            lblCost.Visible = False
            txtCost.Style.Add("display", "none")
            txtCost.Style.Add("visibility", "hidden")
            txtForeignCost.Style.Add("display", "none")
            txtForeignCost.Style.Add("visibility", "hidden")
        Else
            gridEL.Columns(9).Visible = True
            lblCost.Visible = True
            txtForeignCost.Style.Add("display", "block")
            txtForeignCost.Style.Add("visibility", "visible")
        End If

        ' Picks the project box by view, using the same mapping as lsEmpID2 but trimmed.
        Dim lsProjectID = ""
        Select Case cmbViewBy.SelectedIndex
            Case 0
                lsProjectID = txtEmpProj2.Text.Trim
            Case 1
                lsProjectID = txtEmpProj.Text.Trim
            Case 2
                lsProjectID = txtEmpProj2.Text.Trim
        End Select


        ' The flag is reset first, so an empty project leaves it False. Single quotes are doubled
        ' for the SQL literal. Only a scalar result exactly equal to "-1" sets True; any other
        ' result sets False.
        Session("ExpPartofContract") = False
        If lsProjectID <> "" Then
            Dim lsSQLP As String, oExpPartOfContracts As String
            lsSQLP = "SELECT ExpPartofContract FROM Project WHERE ProjectID='" & lsProjectID.Replace("'", "''") & "';"
            oExpPartOfContracts = gf_ExecuteQueryScalar(lsSQLP, Session("CnGlobal"))
            If oExpPartOfContracts = "-1" Then
                Session("ExpPartofContract") = True
            Else
                Session("ExpPartofContract") = False
            End If
        End If


        ' A True system flag forces the totals checkbox off and disables it. Otherwise the
        ' checkbox alone decides. Unchecking sets only display, not visibility.
        If Not IsNothing(Session("DoNotShowTotalsSys")) Then
            If Session("DoNotShowTotalsSys") = True Then
                chkShowTotals.Enabled = False
                chkShowTotals.Checked = False
                pnlTotal.Style("visibility") = "hidden"
                pnlTotal.Style("display") = "none"
            Else
                If chkShowTotals.Checked Then
                    pnlTotal.Style("visibility") = "visible"
                    pnlTotal.Style("display") = "block"
                Else
                    pnlTotal.Style("display") = "none"
                End If
            End If
        Else
            If chkShowTotals.Checked Then
                pnlTotal.Style("visibility") = "visible"
                pnlTotal.Style("display") = "block"
            Else
                pnlTotal.Style("display") = "none"
            End If
        End If

        ' This runs after the totals block, so a hidden grid overrides it and hides the totals
        ' panel and the link area.
        If (gridEL.Visible = False) Then
            pnlTotal.Style("visibility") = "hidden"
            divLink.Style("visibility") = "hidden"
        Else
            divLink.Style("visibility") = "block"
        End If
        ' The custom field list is created before its fields are rendered.
        objCustomUIExpenseLog.CreateCustomList(False)
        objCustomUIExpenseLog.RenderCustomFields("")

        ' All five print links follow lnkPrint's enabled state.
        lnkPrintEL1.Enabled = lnkPrint.Enabled
        lnkPrintEL2.Enabled = lnkPrint.Enabled
        lnkPrintEL3.Enabled = lnkPrint.Enabled
        lnkPrintEL4.Enabled = lnkPrint.Enabled
        lnkPrintEL5.Enabled = lnkPrint.Enabled

        ' The workflow link is set only when a record ID exists. The ID is URI-escaped for the URL
        ' and then JS-encoded because the URL sits inside a JavaScript string in the href.
        If txtELID.Text <> "" Then
            lnkWorkFlow.Attributes.Add("href", "javascript:var Nwnd= window.open('../Workflow/frmWorkflow.aspx?pFromScreen=fromTEScreen&pTEID=" & HttpUtility.JavaScriptStringEncode(Uri.EscapeDataString(txtELID.Text)) & "','Workflow','status=0,top=200,left=50,toolbar=0,width=955,height=740,scrollbars=1,resizable=0');Nwnd.focus();")
        End If
        ' Under DCAA or self-editing, editing is enabled when the person ID is the user's own. It
        ' is also enabled in view 1 when no person is entered. Any other ID in views 0 and 2
        ' disables editing and hides grid column 25. The rest, such as view 0 with an empty ID or
        ' view 1 with another user's ID, only disables. Example: view 1, person "E7", user "E9"
        ' gives disable.
        If Me.ViewState("DCAA_Compliant") = True OrElse Session("giEL_SelfEditingOnly") = True Then
            If Session("gs_UserID") = lsEmpID1 AndAlso lsEmpID1 <> "" Then
                EnableControlsDCAA()
            ElseIf (cmbViewBy.SelectedIndex <> 1) AndAlso (lsEmpID1 <> "") AndAlso (Session("gs_UserID") <> lsEmpID1) Then
                DisableControlsDCAA()
                If gridEL.Visible Then
                    gridEL.Columns(25).Visible = False
                End If
            ElseIf (cmbViewBy.SelectedIndex = 1) AndAlso (lsEmpID1 = "") Then
                EnableControlsDCAA()
            Else
                DisableControlsDCAA()
            End If
        End If
        ' The Nothing check runs before the comparison. This runs after the DCAA rules, so when
        ' not linked to AP these three fields end up enabled.
        If (Not Me.ViewState("ELLinkedToAP") Is Nothing AndAlso Me.ViewState("ELLinkedToAP") = True) Then

            DisableIfLinkedToAP()
        Else
            txtForeignCost.Enabled = True
            txtExpense.Enabled = True
            txtUnits.Enabled = True
        End If

        ' Called last, after every visibility and enable setting above has been applied.
        fp_SetByProjectName()
    End Sub


End Class
