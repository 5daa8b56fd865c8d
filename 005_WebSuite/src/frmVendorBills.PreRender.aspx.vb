' This page wires client-side script to the vendor bill entry controls just before rendering, sets
' which action links are visible, builds the vendor and project lookup lists, and handles the
' Close and Cancel links. fp_FillList stores its DataTables in Session under "VendorBillsVendor"
' and "VendorBillsProject", the same keys the onkeyup handlers pass to GetItems. Three hidden
' fields (HiddenField1, HiddencDoPostBackProject, HiddnDoPostBkActivity) are set to 1 when a
' full-list popup is opened. Each text box's onfocus handler checks its field and, when it is 1,
' posts back after a selection. Cancel reloads a stored bill, disables the vendor box and then
' refills the lookup lists, which changes what PreRender renders next.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.DBNull
Imports BusinessLogicLayer.AccountingLogic
Imports System.Data.SqlTypes
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.VisualBasic.Strings
Imports System.Data.OleDb
Imports System.ComponentModel


Partial Public Class frmVendorBills
    Inherits BasePage

#Region "Page Load"

    ''' <summary>
    ''' PreRender runs after the postback event handlers, so every attribute built here reflects the
    ''' state those handlers left behind, such as whether the vendor box is enabled or the filter
    ''' checkbox is checked.
    ''' </summary>
    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        'Vendor ID TextBox
        txtVendorID.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'VendorBillsVendor',true)")
        ' Turning off browser autocomplete keeps the browser's own suggestion drop-down from
        ' covering the lstMatch list that GetItems fills.
        txtVendorID.Attributes.Add("autocomplete", "off")
        txtVendorID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtVendorID')")

        'Project
        txtProj.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'VendorBillsProject',true)")
        txtProj.Attributes.Add("autocomplete", "off")
        txtProj.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtProj')")

        'Activity/Expense
        txtActivity.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'VBActivityExpense',true)")
        txtActivity.Attributes.Add("autocomplete", "off")
        txtActivity.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtActivity')")

        ' DE11508 - Modifying Vendor ID when it is readonly
        If txtVendorID.Enabled = True Then
            ' The full vendor list is offered only while the vendor box is editable.
            ' chkFilters.Checked is concatenated as the text True or False. Setting HiddenField1
            ' to 1 arms the onfocus handler added to txtVendorID further down, and the trailing
            ' return false stops the image's own click action.
            imgListVendorID.Attributes.Add("onclick", "JavaScript:GetFullList('txtBx=1&ReqObj=2&reqtextbxName=txtVendorID&EmpMNGR=True&status=1" & _
                "&CRul=False" & "&flts=" & chkFilters.Checked & "&pFromVB=1" & "','divFullList','txtVendorID');document.getElementById('HiddenField1').value=1;return false;")
        Else
            ' Removing the handler ensures that one added on an earlier render does not stay
            ' attached once the vendor is locked.
            imgListVendorID.Attributes.Remove("onclick")
        End If

        ' The current project and vendor text is URL-escaped into the request so the popup can
        ' narrow its list. The skip-employee-control flag from Session is also passed so the popup
        ' sees the same setting fp_FillList uses.
        imgListPro.Attributes.Add("onclick", "JavaScript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=txtProj" & "&EmpMNGR=True&status=1" & _
            "&CRul=False" & "&flts=" & chkFilters.Checked & "&SkipEmployeeControl=" & Session("giVB_SkipEmployeeControl") & "&pProjectID=" & Uri.EscapeDataString(txtProj.Text.Trim()) & "&pVendorID=" & Uri.EscapeDataString(txtVendorID.Text.Trim()) & "&pfrmVendorBills=true" & "','divFullList','txtProj');document.getElementById('HiddencDoPostBackProject').value=1;")

        ' The activity/expense popup uses a different txtBx value and also carries the project,
        ' the vendor and the giVB_AllowPConEC session setting.
        ImgListActivity.Attributes.Add("onclick", "javascript:GetFullList('txtBx=19&ReqObj=0&reqtextbxName=txtActivity" & "&flts=" & chkFilters.Checked & "&SkipEmployeeControl=" & Session("giVB_SkipEmployeeControl") & "&pProjectID=" & Uri.EscapeDataString(txtProj.Text.Trim()) & "&pVendorID=" & Uri.EscapeDataString(txtVendorID.Text.Trim()) & "&pgiVB_AllowPConEC=" & Session("giVB_AllowPConEC") & "&pfrmVendorBills=true" & "','divFullList','txtActivity');document.getElementById('HiddnDoPostBkActivity').value=1;")

        ' These four boxes accept only keys that NumericOnly lets through. The amount box is
        ' read-only below, so its filter has no effect while it stays read-only.
        txtUnits.Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")
        txtrate.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtMarkUp.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtAmount.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")

        ' On leaving a box, the overflow check runs first and calcAmount then recomputes using the
        ' name of the box that changed.
        txtUnits.Attributes.Add("onblur", "javascript:CheckOverFlow(this);javascript:calcAmount('txtUnits');")
        txtrate.Attributes.Add("onblur", "javascript:CheckOverFlow(this);javascript:calcAmount('txtrate');")
        txtMarkUp.Attributes.Add("onblur", "javascript:CheckOverFlow(this);javascript:calcAmount('txtMarkUp');")
        ' Amount is read-only because calcAmount derives it from units, rate and markup on the
        ' client.
        txtAmount.ReadOnly = True

        lnkOk.Attributes.Add("onclick", "javascript:return chkUnbilledRI('" & Session("VNDRCustonLabel") & "')")
        ' The confirmation prompt is attached only when the time/expense grid has rows. Otherwise
        ' any earlier handler is removed.
        If grdFrmTE.Items.Count <> 0 Then
            lnkOkTE.Attributes.Add("onclick", "javascript:return chkUnbilledTEConfirm();")
        Else
            lnkOkTE.Attributes.Remove("onclick")
        End If
        ' The script resets HiddenField1 to 0 before posting back, so returning focus triggers one
        ' postback per popup selection rather than one on every later focus.
        txtVendorID.Attributes.Add("onfocus", "if(document.getElementById('HiddenField1').value==1){getElementById('HiddenField1').value=0;__doPostBack('txtVendorID','');}")

        txtBillNo.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event)")
        imgBillNo.Attributes.Add("onmouseover", "javascript:btn_onmouseover(this,'../Theme/CustomImages/ListGlow.gif')")
        imgBillNo.Attributes.Add("onmouseout", "javascript:btn_onmouseout(this,'../Theme/CustomImages/list.gif')")

        lnkHelpTE.Attributes.Add("href", "javascript:DisplayHelp('/unbilled_time_and_expense_details.htm',false);")
        lnkPORecvHelp.Attributes.Add("href", "javascript:DisplayHelp('/purchase_order_without_bill.htm',false)")

        ' Unlike the vendor box, these two handlers do not reset their hidden field in script.
        ' They post back on focus whenever the field still holds 1.
        txtActivity.Attributes.Add("onfocus", "if(document.getElementById('HiddnDoPostBkActivity').value==1) __doPostBack('txtActivity','');")
        txtProj.Attributes.Add("onfocus", "if(document.getElementById('HiddencDoPostBackProject').value==1) __doPostBack('txtProj','');")

        ' Submit shows only while the items grid is displayed as a block. Otherwise the project
        ' journal link is hidden as well.
        If gridVendorBillsItems.Style("display").ToString.ToLower = "block" Then
            lnkSubmit.Visible = True
        Else
            lnklistProjJournal.Visible = False
            lnkSubmit.Visible = False
        End If
        ' Visibility follows the enabled state, so actions that are not allowed are hidden instead
        ' of shown greyed out.
        lnkCancel.Visible = lnkCancel.Enabled
        lnkSave.Visible = lnkSave.Enabled
        lnkDelete.Visible = lnkDelete.Enabled
        lnkPrint.Visible = lnkPrint.Enabled

        ''done to uncheck the discontinued service /Exp checkbox foe non billable items.
        chkBillable.Attributes.Add("onclick", "javascript:UnchkXtraForNonBillablItms('" & chkdServiceOrExp.Checked & "');")

        ' This block runs after the items-grid check above and overrides its journal-link setting.
        ' With the item details panel showing and Save visible, both links follow their enabled
        ' state. In every other case, Attach Files is shown and the journal link is hidden.
        If pnlVBItemDetails.Style("display").ToString.ToLower = "block" And lnkSave.Visible Then
            lnkAttachFiles.Visible = lnkAttachFiles.Enabled
            lnklistProjJournal.Visible = lnklistProjJournal.Enabled
        Else
            lnkAttachFiles.Visible = True
            lnklistProjJournal.Visible = False
        End If

        ' The workflow link is active only while the vendor box is disabled, which Cancel sets
        ' after loading a bill. The GUID kept in ViewState goes through gf_IsGuidMalformed, and
        ' that call's result is what lands in the URL.
        If txtVendorID.Enabled = False Then
            Dim GuidID = mdlGProc.gf_IsGuidMalformed(ViewState("VendorBillGuidID"))
            lnkWorkFlow.Attributes.Add("href", "javascript:var Nwnd= window.open('../Workflow/frmWorkflow.aspx?pFromScreen=fromTEScreen" & "&pTEID=" & GuidID & "','Workflow','status=0,top=200,left=50,toolbar=0,width=955,height=740,scrollbars=1,resizable=0');Nwnd.focus();")
        Else
            lnkWorkFlow.Attributes.Remove("href")
        End If

        Dim stVendorId As String = txtVendorID.Text
        ' The disabled attribute is removed on every render so the journal link stays clickable.
        ' Its script returns false so the click opens the window without posting back.
        lnkViewjournal.Attributes.Remove("disabled")
        lnkViewjournal.Attributes.Add("onClick", "javascript:var Nwnd=window.open('../Project/ProjectJournal.aspx?jVendorID=" & Uri.EscapeDataString(stVendorId) & "&ViewBy=6','BillingJournal','status=0,top=50,left=50,toolbar=0,width=980,height=650,scrollbars=0,resizable=0');  Nwnd.focus(); return false;")


        ' The tab links post back with their own control IDs as the event target, so the server
        ' can tell which tab was clicked.
        lnkViewGeneralTab.Attributes.Add("onclick", "Javascript:__doPostBack('lnkViewGeneralTab','')")
        lnkEPreviousBillsTab.Attributes.Add("onclick", "Javascript:__doPostBack('lnkEPreviousBillsTab','')")
    End Sub

    ''' <summary>
    ''' Builds two lookup lists whose rows each hold a single ID column with parts joined by " |. ".
    ''' It stores them in Session for the autocomplete boxes, first vendors and then projects.
    ''' </summary>
    Private Sub fp_FillList()
        Dim rsData As DataTable = Nothing
        Dim lsSQL As String = ""
        Dim lsEmpFilters As String
        Dim lsProjFilters As String
        Dim lbAddProjFltrs As Boolean

        Try

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' On SQL Server, + returns NULL if any part is NULL, so each optional column is
                ' wrapped in coalesce. The other branch uses the Jet & operator, which joins a
                ' NULL as an empty string.
                lsSQL = "SELECT EmployeeID + ' |. ' + coalesce(EmpLName,'') + ' |. '  + coalesce(EmpFName,'') + ' |. ' + coalesce(EmpMI,'') + ' |. ' +  coalesce(EmpTitle,'') + ' |. ' + coalesce(EmpCompany,'')  as ID"
            Else
                lsSQL = "SELECT EmployeeID & "" |. "" & EmpLName & "" |. ""  & EmpFName & "" |. "" & EmpMI & "" |. "" &  EmpTitle  & "" |. "" &  EmpCompany as ID"
            End If
            ' Vendors are Employee rows with IsSub = -1, the Jet value for True, whose status is
            ' empty or Active.
            lsSQL &= " FROM Employee WHERE ( IsSub = -1 AND (Status IS NULL OR Status='Active')) "

            ' Add Filtering logic for Vendors
            lsEmpFilters = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMP_FILTERS", "", True, UCase(Session("gs_UserID")), False)
            ' The stored filter setting is dropped inside IN (...) as it stands, so a trailing
            ' comma is cut off first. For example, "x,y," becomes "x,y".
            If lsEmpFilters.EndsWith(",") Then
                lsEmpFilters = lsEmpFilters.Substring(0, lsEmpFilters.Length - 1)
            End If
            ' The filter applies only when the checkbox is checked and the setting is not empty.
            ' Otherwise every matching vendor is listed.
            If chkFilters.Checked AndAlso lsEmpFilters <> "" Then
                lsSQL &= " AND EmployeeID IN (" & lsEmpFilters & ") "
            End If
            lsSQL &= " ORDER BY EmployeeID;"

            rsData = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), lsSQL, 1, 10, CInt(Session("MaximumRecords")), True)
            Session("VendorBillsVendor") = rsData
            ' Session now holds the table, so the local reference and SQL text are cleared before
            ' the project query is built.
            rsData = Nothing
            lsSQL = ""

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsSQL = "SELECT ProjectID + ' |. ' + coalesce(ProjectName,'') AS ID FROM Project "
            Else
                lsSQL = "SELECT ProjectID & "" |. ""  & ProjectName AS ID FROM Project "
            End If
            ' When employee control applies, projects are limited to those with a ControlType 1
            ' EmployeeControl row for the current user. It does not apply when the skip flag is
            ' set, security is off, or the user is SUPERVISOR. Single quotes in the user ID are
            ' doubled to keep the literal intact.
            If Session("giVB_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper() <> "SUPERVISOR" Then
                lsSQL += " INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC "

                lsSQL &= " ON Project.ProjectID = EC.ControlID "
                lsSQL &= " WHERE (ProjectStatus IS NULL OR ProjectStatus='Active') "
                lsProjFilters = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "PROJ_FILTERS", "", True, UCase(Session("gs_UserID")), False)
                If lsProjFilters.EndsWith(",") Then
                    lsProjFilters = lsProjFilters.Substring(0, lsProjFilters.Length - 1)
                End If
                If chkFilters.Checked AndAlso lsProjFilters <> "" Then
                    lsSQL &= "AND ProjectID IN(" & lsProjFilters & ") "
                End If
                lsSQL &= "  ORDER BY ProjectID;"
            Else

                Dim lsfiltersPerm As String = String.Empty

                ' Only an explicit False in UseProjectCtrl lists all active projects here. A
                ' missing session value falls to the Else branch, where project control applies.
                If Not IsNothing(Session("UseProjectCtrl")) AndAlso Session("UseProjectCtrl") = False Then
                    lsSQL &= " WHERE (ProjectStatus IS NULL OR ProjectStatus='Active') "
                    lsProjFilters = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "PROJ_FILTERS", "", True, UCase(Session("gs_UserID")), False)

                    If lsProjFilters.EndsWith(",") Then
                        lsProjFilters = lsProjFilters.Substring(0, lsProjFilters.Length - 1)
                    End If
                    If chkFilters.Checked AndAlso lsProjFilters <> "" Then
                        lsSQL &= "AND ProjectID IN(" & lsProjFilters & ") "
                    End If
                    lsSQL &= "  ORDER BY ProjectID;"
                Else
                    'Checking for Project Ctrl permiision
                    '2768 | Incorrect Message Provided During Vendor Bill Entry
                    If txtVendorID.Text.Trim() <> "" Then
                        ' With a vendor entered, the query is a three-part UNION ALL. The parts
                        ' are controlled projects tied to this vendor, active projects with no
                        ' ControlType 1 control rows, and projects with ProjectControlOff = -1.
                        ' The first two parts sit in the derived table myProj, and this branch
                        ' adds no ORDER BY.
                        If UCase(Session("gs_DataProvider")) = "SQL" Then
                            lsSQL = "SELECT ProjectID + ' |. ' + coalesce(ProjectName,'') AS ID  "
                        Else
                            lsSQL = "SELECT ProjectID & "" |. ""  & ProjectName AS ID "
                        End If
                        lsSQL &= "FROM (SELECT Project.ProjectID, Project.ProjectName "
                        lsSQL &= "FROM Project "
                        '9796| CR | Provide filters to display inactive flag projects and vendors based on system control setting
                        lsSQL &= "LEFT JOIN ProjectControl ON Project.ProjectID = ProjectControl.ProjectID "
                        lsSQL &= "WHERE (ProjectStatus = 'Active') AND ProjectControlOff = 0 "

                        lsProjFilters = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "PROJ_FILTERS", "", True, UCase(Session("gs_UserID")), False)
                        If lsProjFilters.EndsWith(",") Then
                            lsProjFilters = lsProjFilters.Substring(0, lsProjFilters.Length - 1)
                        End If
                        If chkFilters.Checked AndAlso lsProjFilters <> "" Then
                            lsSQL &= "AND Project.ProjectID IN(" & lsProjFilters & ") "
                            ' lbAddProjFltrs records that the filter was added to the first part,
                            ' so the same IN list is repeated in the other two parts of the union.
                            lbAddProjFltrs = True
                        End If
                        ' Requiring ProjectControl.ProjectID to be non-null keeps only projects
                        ' that actually have a matching control row, even though the join is a
                        ' LEFT JOIN.
                        lsSQL &= " AND (ProjectControl.ProjectID IS NOT NULL) AND (ProjectControl.ControlType=1) "
                        lsSQL &= " AND (ProjectControl.ControlID='" & txtVendorID.Text.Trim().Replace("'", "''") & "') "
                        lsSQL &= " UNION ALL  SELECT Project.ProjectID, Project.ProjectName "
                        lsSQL &= " FROM Project"
                        lsSQL &= " Left Join"
                        lsSQL &= " ("
                        lsSQL &= " SELECT ProjectControl.ProjectID FROM ProjectControl  WHERE ControlType=1) "
                        lsSQL &= " dProjectControl ON Project.ProjectID = dProjectControl.ProjectID  "
                        lsSQL &= " WHERE (ProjectStatus = 'Active') AND (((dProjectControl.ProjectID) Is  Null)) AND ProjectControlOff = 0 "
                        If lbAddProjFltrs Then
                            lsSQL &= "AND Project.ProjectID IN(" & lsProjFilters & ") "
                        End If
                        lsSQL &= ") as myProj "
                        lsSQL &= "UNION ALL "

                        If UCase(Session("gs_DataProvider")) = "SQL" Then
                            lsSQL &= "SELECT ProjectID + ' |. ' + coalesce(ProjectName,'') AS ID  "
                        Else
                            lsSQL &= "SELECT ProjectID & "" |. ""  & ProjectName AS ID "
                        End If
                        lsSQL &= "FROM Project WHERE ((ProjectStatus = 'Active') AND ProjectControlOff = -1) "
                        If lbAddProjFltrs Then
                            lsSQL &= "AND Project.ProjectID IN(" & lsProjFilters & ") "
                        End If
                    Else
                        ' With no vendor entered, the list is every project whose status is empty
                        ' or Active, narrowed by the saved filter when the checkbox is checked.
                        lsSQL &= " WHERE (ProjectStatus IS NULL OR ProjectStatus='Active') "
                        lsProjFilters = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "PROJ_FILTERS", "", True, UCase(Session("gs_UserID")), False)
                        If lsProjFilters.EndsWith(",") Then
                            lsProjFilters = lsProjFilters.Substring(0, lsProjFilters.Length - 1)
                        End If
                        If chkFilters.Checked AndAlso lsProjFilters <> "" Then
                            lsSQL &= "AND ProjectID IN(" & lsProjFilters & ") "
                        End If
                        lsSQL &= "  ORDER BY ProjectID;"
                    End If
                End If

            End If

            ' The finished project query is run with the same arguments as the vendor query. Its
            ' result is stored under the key that txtProj's onkeyup handler passes to GetItems.
            rsData = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), lsSQL, 1, 10, CInt(Session("MaximumRecords")), True)
            Session("VendorBillsProject") = rsData
        Catch ex As Exception
            ' Errors are logged and not rethrown. If the project query fails after the vendor
            ' query succeeded, the vendor list is updated but the project list keeps its earlier
            ' Session value.
            gp_LogExceptionHandler(ex, False, "")
        Finally
            rsData = Nothing
            lsSQL = Nothing
        End Try

    End Sub

#End Region

#Region "Close button Click"

    ''' <summary>
    ''' The link does two jobs. When its text is "Return", the edit panel is open, so the panel is
    ''' hidden and the bill-number controls and Save are restored. Otherwise it registers script
    ''' that calls LogoutNavigator, passing true when the page was opened with a query string.
    ''' </summary>
    Protected Sub lnkClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkClose.Click
        ' Scroll position restoration is turned off for this response.
        MaintainScrollPositionOnPostBack = False
        If lnkClose.Text = "Return" Then
            HideControls("Hide Edit Panel")
            lnkClose.Text = "Close"
            chkChangeBillNo.Checked = False
            txtChangeBillNo.Visible = False
            chkChangeBillNo.Visible = False
            txtBillNo.Visible = True
            hdnInnerTabSel.Value = "Items"
            lnkSave.Enabled = True
        Else
            If Not Request.QueryString Is Nothing AndAlso Request.QueryString.Count > 0 Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Close Window", "<script language=Javascript> LogoutNavigator(true); </script>")
            Else
                Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Close Window", "<script language=Javascript> LogoutNavigator(false); </script>")
            End If
        End If
    End Sub

#End Region

#Region "Cancel function"

    ''' <summary>
    ''' Restores the toolbar to its idle state. Delete, Submit and New follow the permissions held
    ''' in Session, Cancel stays disabled and Save is enabled.
    ''' </summary>
    Public Sub fp_CancelVB()

        lnkDelete.Enabled = Session("giVB_AllowDelete")
        lnkSubmit.Enabled = Session("giVB_AllowSubmit")
        lnkCancel.Enabled = False
        lnkNew.Enabled = Session("giVB_AllowAddNew")
        lnkSave.Enabled = True
    End Sub

    Protected Sub lnkCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCancel.Click

        fp_CancelVB()
        fp_ClearControls()
        ' After clearing the form, the page loads the bill with the lowest VendorBillID and keeps
        ' its number in ViewState.
        txtBillNo.Text = gf_ExecuteQueryScalar("select top 1 BillNumber from VendorBill order by VendorBillID ", Session("cnGlobal")).ToString
        ViewState("txtBillNo") = txtBillNo.Text

        Dim lsVendBillID As String
        ' Option Strict is Off, so the scalar result is converted to a String implicitly.
        lsVendBillID = gf_ExecuteQueryScalar("select top 1 VendorBillID from VendorBill order by VendorBillID ", Session("cnGlobal"))
        fp_VBDetails(lsVendBillID)


        Dim lsVendorBillID As String = lsVendBillID
        fp_fillGridVendorBillItems(lsVendorBillID, 0)
        fp_GetVendorBillIDJetSql(lsVendorBillID)

        ' Locking the vendor box changes the next PreRender: the vendor full-list handler is
        ' removed and the workflow link becomes active.
        txtVendorID.Enabled = False

        HideControls("Hide Edit Panel")
        pnlVBTabs.Visible = True
        hdnInnerTabSel.Value = "Items"

        ' NewMode is reset so later postbacks treat the page as showing an existing bill.
        Session("NewMode") = False
        ' The lists are refilled last so fp_FillList reads the vendor ID text as it stands after
        ' the bill has been reloaded.
        fp_FillList()
        fp_FillActExpItems()

    End Sub

#End Region

End Class
