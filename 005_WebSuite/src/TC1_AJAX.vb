' Prepares the time-entry page on each render by deciding which text box holds the employee and
' which holds the project, based on the view-by selection. It then writes client-side onclick
' handlers that send those values and session permission flags to GetFullList. Before that it can
' lock the employee box to the logged-in user and clear entry fields after a cancel-all request.
' Afterwards it sets visibility from session flags and applies DCAA or self-editing rules and
' AP-link locks, in that order. It finishes by swapping project number and name when match-by-name
' is checked.
Imports BQTimeLock2017Netx64
Imports BQAccounting2017
Imports System
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' PreRender runs after postback event handlers in the ASP.NET page lifecycle, so everything
    ''' below works on the values those handlers left.
    ''' </summary>
    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        ' In view 1 the first box holds the project, so the project-control flag is refreshed from
        ' it using the shared OleDb connection kept in session. If the box is empty, the flag
        ' keeps its earlier session value.
        If cmbViewBy.SelectedIndex = 1 Then
            If txtEmpProj.Text <> "" Then
                Session("UseProjectCtrl") = gf_IsProjectControlON(txtEmpProj.Text.Trim(), CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
            End If
            chkMatchByName.Visible = False
        Else
            chkMatchByName.Visible = True
        End If

        ' The supervisor check upper-cases the ID, so any casing of that user skips all the
        ' restrictions in this block.
        If Session("gs_UserID") <> "" AndAlso Not (Session("gs_UserID").ToString.ToUpper = "SUPERVISOR") Then
            If Session("giTERUDNUrTEs") = False Then
                ' When managers may read or update other users' entries, the empty branch leaves
                ' both boxes editable.
                If Session("gi_TEAllow_RUD_EmpMNGR") = True Then

                Else
                    ' In views 0 and 2 the first box is forced to the user ID and made read-only.
                    ' It is then blanked when the user type does not fit the view: a vendor in
                    ' view 0, or a non-vendor in view 2, gets an empty read-only box.
                    If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
                        txtEmpProj.Text = Session("gs_UserID")
                        If cmbViewBy.SelectedIndex = 0 And Session("gs_IsLoggedInUserVendor") = True Then
                            txtEmpProj.Text = ""
                        ElseIf cmbViewBy.SelectedIndex = 2 And Session("gs_IsLoggedInUserVendor") = False Then
                            txtEmpProj.Text = ""
                        End If
                        txtEmpProj.ReadOnly = True
                        txtEmpProj2.ReadOnly = False
                    Else
                        ' In view 1 the employee sits in the second box, so that box is the one
                        ' locked to the user.
                        txtEmpProj2.Text = Session("gs_UserID")
                        txtEmpProj2.ReadOnly = True
                        txtEmpProj.ReadOnly = False
                    End If
                End If
            End If

            ' Checking for Nothing first avoids comparing a missing session value with True.
            If Session("UseProjectCtrl") IsNot Nothing Then
                If Session("UseProjectCtrl") = True Then
                    fp_txtEmpProjTextChange(txtEmpProj)
                End If
            End If
        End If

        If _RequestingControl IsNot Nothing Then
            ' The ID is compared in upper case, so either casing of the cancel-all controls clears
            ' the entry fields before the lookups and edit rights below are built from them.
            If _RequestingControl.ID.ToString.ToUpper() = "CMDCANCELALL" Or _RequestingControl.ID.ToString.ToUpper() = "LNKCANCELALL" Then
                ' Marks the next entry as new and drops the hidden id of the selected line.
                Session("NewEntry") = True
                txtQETEID.Value = String.Empty

                ' In views 0 and 2 the project name is cleared together with the project box,
                ' since both describe the same project.
                If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
                    txtProjectName.Text = String.Empty
                    txtEmpProj2.Text = String.Empty
                Else
                    txtEmpProj2.Text = String.Empty
                End If

                txtTEBillRate.Text = String.Empty
                txtTECostRate.Text = String.Empty
                txtTEDescription.Text = String.Empty
                txtTEMemo.Text = String.Empty
                txtTETax1.Text = String.Empty
                txtTETax2.Text = String.Empty
                txtTETax3.Text = String.Empty
                txtActivity.Text = String.Empty
            End If
        End If

        ' Maps the boxes back to employee and project whatever the view, so cEID always carries
        ' the employee and cPID the project. For example, in view 1 with txtEmpProj "P100" and
        ' txtEmpProj2 "E7", cEID=E7 and cPID=P100.
        Dim sTmpEmployee As String = String.Empty
        Dim sTmpProject As String = String.Empty
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            sTmpEmployee = txtEmpProj.Text
            sTmpProject = txtEmpProj2.Text
        Else
            sTmpEmployee = txtEmpProj2.Text
            sTmpProject = txtEmpProj.Text
        End If

        ' Each view sets its labels and both list handlers. ReqObj carries the view index and
        ' txtBx tells which box asked. Text values are escaped with Uri.EscapeDataString, while
        ' session flags are concatenated as their string form. SkipEmployeeControl is added only
        ' to the list of the box that holds the project.
        If cmbViewBy.SelectedIndex = 0 Then
            lblEmpProj.Text = Session("gs_Employee_CusLabels_0")
            lblEmpProj2.Text = Session("gs_Project_CusLabels_0") & ":"
            lblQEProjectHeader.Text = Session("gs_Project_CusLabels_0")
            lstcmbEmp1.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=1&ReqObj=0&EmpMNGR=" & Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & Session("giTERUDNUrTEs") & "&cEID=" & Uri.EscapeDataString(sTmpEmployee) & "&CRul=True" & "&cPID=" & Uri.EscapeDataString(sTmpProject) & "&PC=" & Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj&flts=" & chkFilters.Checked & "&ProjMngr=" & Session("gi_TEAllow_RUD_ProjMgrOnly") & "','divFullList','txtEmpProj',true)")
            lstcmbEmp2.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('frm=tc1&txtBx=2&ReqObj=0&EmpMNGR=" & Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & Session("giTERUDNUrTEs") & "&cEID=" & Uri.EscapeDataString(sTmpEmployee) & "&CRul=True" & "&cPID=" & Uri.EscapeDataString(sTmpProject) & "&PC=" & Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj2&flts=" & chkFilters.Checked & "&SkipEmployeeControl=" & Session("giTE_SkipEmployeeControl") & "&ProjMngr=" & Session("gi_TEAllow_RUD_ProjMgrOnly") & "','divFullList','txtEmpProj2',true)")

        ElseIf cmbViewBy.SelectedIndex = 1 Then
            lblEmpProj.Text = Session("gs_Project_CusLabels_0")
            lblEmpProj2.Text = Session("gs_Employee_CusLabels_0") & "/" & Session("VNDRCustonLabel") & ":"
            lblQEProjectHeader.Text = Session("gs_Employee_CusLabels_0")
            lstcmbEmp1.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=1&ReqObj=1&EmpMNGR=" & Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & Session("giTERUDNUrTEs") & "&cEID=" & Uri.EscapeDataString(sTmpEmployee) & "&CRul=True" & "&cPID=" & Uri.EscapeDataString(sTmpProject) & "&PC=" & Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj&flts=" & chkFilters.Checked & "&SkipEmployeeControl=" & Session("giTE_SkipEmployeeControl") & "&ProjMngr=" & Session("gi_TEAllow_RUD_ProjMgrOnly") & "','divFullList','txtEmpProj')")
            lstcmbEmp2.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('frm=tc1&txtBx=2&ReqObj=1&EmpMNGR=" & Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & Session("giTERUDNUrTEs") & "&cEID=" & Uri.EscapeDataString(sTmpEmployee) & "&CRul=True" & "&cPID=" & Uri.EscapeDataString(sTmpProject) & "&PC=" & Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj2&flts=" & chkFilters.Checked & "&ProjMngr=" & Session("gi_TEAllow_RUD_ProjMgrOnly") & "','divFullList','txtEmpProj2',false)")
        ElseIf cmbViewBy.SelectedIndex = 2 Then
            lblEmpProj.Text = Session("VNDRCustonLabel")
            lblEmpProj2.Text = Session("gs_Project_CusLabels_0") & ":"
            lblQEProjectHeader.Text = Session("gs_Project_CusLabels_0")
            lstcmbEmp1.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=1&ReqObj=2&EmpMNGR=" & Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & Session("giTERUDNUrTEs") & "&cEID=" & Uri.EscapeDataString(sTmpEmployee) & "&CRul=True" & "&cPID=" & Uri.EscapeDataString(sTmpProject) & "&PC=" & Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj&flts=" & chkFilters.Checked & "&ProjMngr=" & Session("gi_TEAllow_RUD_ProjMgrOnly") & "' ,'divFullList','txtEmpProj')")
            lstcmbEmp2.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('frm=tc1&txtBx=2&ReqObj=2&EmpMNGR=" & Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & Session("giTERUDNUrTEs") & "&cEID=" & Uri.EscapeDataString(sTmpEmployee) & "&CRul=True" & "&cPID=" & Uri.EscapeDataString(sTmpProject) & "&PC=" & Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj2&flts=" & chkFilters.Checked & "&SkipEmployeeControl=" & Session("giTE_SkipEmployeeControl") & "&ProjMngr=" & Session("gi_TEAllow_RUD_ProjMgrOnly") & "','divFullList','txtEmpProj2')")
        End If

        ' A line linked to AP, or a billed selection, loses the project list handler. Remove after
        ' Add means only the final state is rendered.
        If Me.ViewState("TELinkedToAP") = True Or hdnisBilledSelected.Value = "True" Then
            lstcmbEmp2.Attributes.Remove("onclick")
        End If

        ' The activity list sends the view index straight as ReqObj, adds the PConEc security flag
        ' and sets skipWarning before opening.
        lstActivity.Attributes.Add("onclick", "javascript:skipWarning=true;SwapListMatch(this);GetFullList('frm=tc1&txtBx=3&ReqObj=" & cmbViewBy.SelectedIndex & "&EmpMNGR=" & Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & Session("giTERUDNUrTEs") & "&cEID=" & Uri.EscapeDataString(sTmpEmployee) & "&CRul=True" & "&cPID=" & Uri.EscapeDataString(sTmpProject) & "&PC=" & Session("UseProjectCtrl") & "&reqtextbxName=txtActivity&flts=" & chkFilters.Checked & "&SkipEmployeeControl=" & Session("giTE_SkipEmployeeControl") & "&PConEcSecurity=" & Session("giTE_ApplyPConEC") & "','divFullList','txtActivity');")

        If Me.ViewState("TELinkedToAP") = True Or hdnisBilledSelected.Value = "True" Then
            lstActivity.Attributes.Remove("onclick")
        End If
        ' The account lists use fixed parameters that do not depend on the view. Each has its own
        ' lock: income is removed when billed, expense when linked to AP.
        lstIncomeAccount.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('frm=tc1&txtBx=TEELIncomeExpenseAccountID&ReqObj=0&reqtextbxName=txtIncomeAccount&flts=false&checkAccountDisplayType=true','divFullList','txtIncomeAccount');")
        If hdnisBilledSelected.Value = "True" Then
            lstIncomeAccount.Attributes.Remove("onclick")
        End If
        lstExpenseAccount.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('frm=tc1&txtBx=TEELIncomeExpenseAccountID&ReqObj=0&reqtextbxName=txtExpenseAccount&flts=false&checkAccountDisplayType=true','divFullList','txtExpenseAccount');")
        If Me.ViewState("TELinkedToAP") = True Then
            lstExpenseAccount.Attributes.Remove("onclick")
        End If
        ' The class list also receives hdnClassID, so the chosen class id can be written next to
        ' its text.
        lstClass.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('frm=tc1&txtBx=TEELClass&ReqObj=0&reqtextbxName=txtClass&flts=false','divFullList','txtClass',false,'hdnClassID',1);")
        If Me.ViewState("TELinkedToAP") = True Or hdnisBilledSelected.Value = "True" Then
            lstClass.Attributes.Remove("onclick")
        End If

        ' Showing uses Visible on all four controls, but hiding goes through
        ' SetVisibilityCssStyle.
        If Session("SHOW_START_STOP") = True Then
            ddStartTime.Visible = True
            ddStopTime.Visible = True
            Label1.Visible = True
            Label2.Visible = True
        Else
            SetVisibilityCssStyle(ddStartTime, False)
            SetVisibilityCssStyle(ddStopTime, False)
            SetVisibilityCssStyle(Label1, False)
            SetVisibilityCssStyle(Label2, False)
        End If

        ' The same show/hide pattern applies to each hours box, while its label is toggled with
        ' Visible.
        If Session("ShowAHrs") = False Then
            SetVisibilityCssStyle(txtaHours, False)
            lblaHours.Visible = False
        Else
            SetVisibilityCssStyle(txtaHours, True)
            lblaHours.Visible = True
        End If

        If Session("ShowBHrs") = False Then
            SetVisibilityCssStyle(txtTEHours, False)
            lblTEHours.Visible = False
        Else
            SetVisibilityCssStyle(txtTEHours, True)
            lblTEHours.Visible = True
        End If

        ' This runs after the SHOW_START_STOP block, so a cancel-all hides the start and stop
        ' labels even when that flag is on.
        If _RequestingControl IsNot Nothing Then
            ' The ID is compared in upper case, so either casing of the cancel-all controls hides
            ' the start and stop labels.
            If _RequestingControl.ID.ToString.ToUpper() = "CMDCANCELALL" Or _RequestingControl.ID.ToString.ToUpper() = "LNKCANCELALL" Then
                SetVisibilityCssStyle(Label1, False)
                SetVisibilityCssStyle(Label2, False)
            End If
        End If

        'CF-3220: Changes to hide Update link if record is read only.
        If Not lnkUpdate.Enabled Then
            lnkUpdate.Visible = False
        Else
            lnkUpdate.Visible = True
        End If
        'CF-3220: Changes to hide Save link if record is read only.
        If Not lnkSave.Enabled Then
            lnkSave.Visible = False
        Else
            lnkSave.Visible = True
        End If

        ' Custom fields are rebuilt and rendered on every request, after the standard fields are
        ' set.
        objCustomUITimeEntry.CreateCustomList(False)
        objCustomUITimeEntry.RenderCustomFields("")

        ' All ten print variants follow the enabled state of the main print link.
        lnkPrintSV1.Enabled = lnkPrint.Enabled
        lnkPrintSV2.Enabled = lnkPrint.Enabled
        lnkPrintSV3.Enabled = lnkPrint.Enabled
        lnkPrintSV4.Enabled = lnkPrint.Enabled
        lnkPrintSV5.Enabled = lnkPrint.Enabled
        lnkPrintSV6.Enabled = lnkPrint.Enabled
        lnkPrintSV7.Enabled = lnkPrint.Enabled
        lnkPrintSV8.Enabled = lnkPrint.Enabled
        lnkPrintSV9.Enabled = lnkPrint.Enabled
        lnkPrintSV10.Enabled = lnkPrint.Enabled

        ' Edit rights depend on whether the user is the employee shown. Own record enables.
        ' Another employee in views 0 or 2 disables and hides grid column 20. View 1 with no
        ' employee enables. Any other case disables: for example, an empty employee in view 0, or
        ' view 1 showing a different employee.
        If ViewState("DCAA_Compliant") = True OrElse Session("giTE_SelfEditingOnly") = True Then
            If Session("gs_UserID") = sTmpEmployee AndAlso sTmpEmployee <> "" Then
                EnableControlsDCAA()
            ElseIf cmbViewBy.SelectedIndex <> 1 AndAlso sTmpEmployee <> "" AndAlso Session("gs_UserID") <> sTmpEmployee Then
                DisableControlsDCAA()
                If gridTE.Visible Then
                    gridTE.Columns(20).Visible = False
                End If
            ElseIf cmbViewBy.SelectedIndex = 1 AndAlso sTmpEmployee = "" Then
                EnableControlsDCAA()
            Else
                DisableControlsDCAA()
            End If
        End If

        ' This runs after the DCAA block, so the AP-link locks still apply when that block
        ' re-enabled the panel.
        If Me.ViewState("TELinkedToAP") IsNot Nothing AndAlso Me.ViewState("TELinkedToAP") = True Then ' If a Time Entry line item linked to an AP/AR item then disable the fields
            DisableIfLinkedToAP()
        End If
        ' The paste-special popup receives the filter flag, the view and the escaped first box.
        ' Its return false stops the link from posting back.
        If LnkPasteSpecial.Enabled = False Then
            LnkPasteSpecial.Attributes.Remove("Onclick")
        Else
            LnkPasteSpecial.Attributes.Add("OnClick", "javascript:var Nwnd= window.open('../TimeExpense/Pastespecial.aspx?flts=" & chkFilters.Checked & "&viewby=" & cmbViewBy.SelectedIndex & "&CurEmpID=" & Uri.EscapeDataString(txtEmpProj.Text) & "','PastespecialDailogue','status=0,top=20,left=70,toolbar=0,width=630,height=400,scrollbars=1,resizable=0');Nwnd.focus();return false;")
        End If

        ' Called last so the swap works on the final text of the boxes.
        fp_SetByProjectName()
    End Sub

    ''' <summary>
    ''' When match by name is checked in views 0 and 2, the project number and project name boxes
    ''' trade places, and the name is copied to the quick-entry box and tooltip. For example,
    ''' txtEmpProj2 "P100" with name "Roof repair" becomes txtEmpProj2 "Roof repair" and
    ''' txtProjectName "P100". View 1 is left untouched.
    ''' </summary>
    Private Sub fp_SetByProjectName()
        If chkMatchByName.Checked Then
            Dim strEmpProject As String = txtEmpProj2.Text.Trim
            Dim strProjectName As String = txtProjectName.Text.Trim

            If cmbViewBy.SelectedIndex <> 1 Then
                txtQEEmpProj.Text = strProjectName
                txtEmpProj2.Text = strProjectName
                txtEmpProj2.ToolTip = strProjectName
                txtProjectName.Text = strEmpProject
            End If
        Else
            txtProjectName.ToolTip = txtProjectName.Text
        End If

    End Sub

    ''' <summary>
    ''' Only locks quick-entry project, activity, hours and overtime. Nothing here re-enables them.
    ''' </summary>
    Protected Sub DisableIfLinkedToAP()
        chkOT.Enabled = False
        txtQEEmpProj.ReadOnly = True
        txtQEActivity.ReadOnly = True
        txtQEAHrs.ReadOnly = True
    End Sub

    ''' <summary>
    ''' Undoes the DCAA lock: it enables the main panel, attachments and memo, and shows grid column
    ''' 20, which PreRender hides for another employee's records.
    ''' </summary>
    Protected Sub EnableControlsDCAA()
        pnlMain.Enabled = True
        lnkAttachFiles.Enabled = True
        memoTimeStamp.Disabled = False
        If gridTE.Visible Then
            gridTE.Columns(20).Visible = True
        End If
    End Sub

End Class
