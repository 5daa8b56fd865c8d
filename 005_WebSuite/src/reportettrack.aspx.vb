' Builds the first-load state of the submit dialog: which routing choice is preselected, whether
' approve and reject can be used, and which people can be picked in the person list. Page_Load
' reads many Session flags and query-string values to work out which screen opened the dialog.
' Only the first matching context applies its permission check and list source. Once cmbEmp is
' bound, the method picks a default route, runs the vendor handler, attaches client scripts
' through addattributes and binds the submit types. The form's state is shared through Session
' keys and through _ReqPage, which only the EL3 context sets to 1.
Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.Exchange.WebServices.Data
Imports System.Web.Security.AntiXss
Imports System.Net.Mail
Imports BQTimeLock2017Netx64
Imports WebSuite.WSP.Accounting.LaunchPad


Partial Public Class SubmitForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Does nothing on postbacks, so choices the user makes in the dialog survive round trips; all
    ''' defaults are set only when the page is first requested.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then

            '******************************************
            'Mar-25-2021 removing Click Once Disclaimer from Timesheet and Expense
            pnlDisclaimer.Visible = False
            ' Reset on every first load so a True left by an earlier dialog cannot carry over; it
            ' becomes True again only when a disclaimer is actually shown.
            Session("ShowDisclaimer") = False
            txtDisclaimer.Text = ""
            ' These are the compact layout values; the disclaimer branch below replaces them (memo
            ' 250px to 349px, main 350px to 450px) to make room for the panel.
            pnlMemo.Style.Add("top", "250px")
            pnlMain.Style.Add("height", "350px")
            '**************************

            Dim asEmployeeType As String()
            ' Bound to cmbSubmitType near the end of the load; index 0, "Billing and Payroll", is
            ' the default unless a workflow supplies a value.
            Dim asSubmitType() As String = {"Billing and Payroll", "Billing", "Payroll"}

            ' The disclaimer is considered only for the timesheet and expense contexts listed
            ' here; other callers always get the compact layout.
            If Session("AJAX") = True Or Session("SIMPLETE") = True Or Session("SIMPLEEL") = True Or
                    Session("FROM_TCSV2") = True Or Session("FROM_EL1") = True Or
                Session("FROM_TCSV1") = True Or Session("FROM_EL3") = True Or Session("TEReviewer") = True Then

                '******************************************
                'Mar-25-2021 removing Click Once Disclaimer from Timesheet and Expense
                Dim Show_Disclaimer As Boolean = gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "SECURITY_CHKSHOWDISCLAIMER", "0", False, "", False)
                ' The setting defaults to "0", so a missing setting means no disclaimer.
                If Show_Disclaimer = True Then
                    Dim Disclaimer_txt As String
                    Disclaimer_txt = gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "SECURITY_TXTDISCLAIMER", "", False, "", False)
                    ' Whitespace-only text counts as empty, so an enabled setting with blank text
                    ' still leaves the panel hidden.
                    If Trim(Disclaimer_txt) <> "" Then
                        txtDisclaimer.Text = Disclaimer_txt
                        pnlDisclaimer.Visible = True
                        pnlMemo.Style.Add("top", "349px")
                        pnlMain.Style.Add("height", "450px")
                        Session("ShowDisclaimer") = True
                    End If
                End If
            End If

            'End of Click Once Disclaimer
            '************************************
            Session("UseCustomSubmitalValidation") = False

            ' Off by default; in this method it is switched on only when the user's routing code
            ' is empty or 0, which selects "submit to".
            cmbEmp.Enabled = False

            ' In VB And binds tighter than Or, so this reads as (TCWV2 without TCSV2 or EL2) or
            ' (TCSV1 without EL1 or TCWV1). The If/ElseIf chain stops at the first match, so later
            ' contexts apply only when every earlier test fails.
            If Session("FROM_TCSV2") = False And Session("FROM_EL2") = False And Session("FROM_TCWV2") = True Or
                Session("FROM_TCSV1") = True And Session("FROM_EL1") = False And Session("FROM_TCWV1") = False Then

                ' Approve and reject follow the timesheet and expense approval right in this
                ' branch.
                If Session("giAllowToApproveTEs") = False Then
                    rbApprove.Enabled = False
                    rbReject.Enabled = False
                Else
                    rbApprove.Enabled = True
                    rbReject.Enabled = True
                End If

                _ReqPage = 0

                ' Each branch passes the project and employee IDs from its own context's Session
                ' keys (TCSV_, EL_ or ELST_), with the user ID and data provider upper-cased; the
                ' source is bound further down, once the chain ends.
                cmbEmp.DataSource = ff_Build_ddTables("EmpVen", Session("SubmitFilterOn"),
                    UCase(Session("gs_UserID")),
                    Session("MaximumRecords"),
                    UCase(Session("gs_DataProvider")),
                    CType(Session("cnGlobal"), OleDb.OleDbConnection),
                    Session("TCSV_CurrentProjectID"),
                    Session("TCSV_CurrentEmployeeID"),
                    True)

            ElseIf Session("FROM_TCSV3") = False And Session("FROM_EL3") = True And Session("FROM_TCWV3") = False Then

                ' The EL3 context uses the EL posting right rather than the timesheet approval
                ' right.
                If Session("giELAllowPost") = False Then
                    rbApprove.Enabled = False
                    rbReject.Enabled = False
                Else
                    rbApprove.Enabled = True
                    rbReject.Enabled = True
                End If

                ' The only branch that sets 1; every other matching branch sets 0, and when
                ' nothing matches the field keeps whatever value it already had.
                _ReqPage = 1

                cmbEmp.DataSource = ff_Build_ddTables("EmpVen", Session("SubmitFilterOn"),
                    UCase(Session("gs_UserID")),
                    Session("MaximumRecords"),
                    UCase(Session("gs_DataProvider")),
                    CType(Session("cnGlobal"), OleDb.OleDbConnection),
                    Session("EL_CurrentProjectID"),
                    Session("EL_CurrentEmployeeID"),
                    True)

            ElseIf Session("AJAX") = True Or Session("SIMPLETE") = True Then
                ' AJAX also appears in the next test, but this branch always catches it first, so
                ' the branch after this one is reached only through SIMPLEEL. Custom validation
                ' needs SIMPLETE plus an app setting that is present and true; every other case
                ' shows the normal submit-to block.
                If Session("SIMPLETE") = True Then
                    If Not ConfigurationManager.AppSettings("UseCustomSubmitalValidation") Is Nothing Then
                        If (CBool(ConfigurationManager.AppSettings("UseCustomSubmitalValidation")) = True) Then
                            Session("UseCustomSubmitalValidation") = True
                            divSubmitTo.Style.Add("display", "none")
                            divCustom.Style.Add("display", "block")
                            ' Fills the custom drop-down with the descriptions of the list named
                            ' StateList, sorted; if the query gives no rows the drop-down is left
                            ' unbound.
                            Dim state_tbl As New DataTable
                            Dim csql As String = "SELECT CustomddListDetail.Description as CustomListID "
                            csql &= " FROM CustomddList INNER JOIN CustomddListDetail ON CustomddList.ListID = CustomddListDetail.ListID "
                            csql &= " WHERE CustomddList.ListName='StateList' ORDER BY CustomddListDetail.Description;"
                            state_tbl = gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), csql, 0, 10, 0, True)
                            If Not state_tbl Is Nothing AndAlso state_tbl.Rows.Count > 0 Then
                                cmbCustomValidationDropDown.DataSource = state_tbl
                                cmbCustomValidationDropDown.DataValueField = "CustomListID"
                                cmbCustomValidationDropDown.DataTextField = "CustomListID"
                                cmbCustomValidationDropDown.DataBind()
                                ' A "-----" entry is added after the last row and selected, so no
                                ' state is chosen until the user picks one.
                                cmbCustomValidationDropDown.Items.Insert(cmbCustomValidationDropDown.Items.Count, "-----")
                                cmbCustomValidationDropDown.SelectedValue = "-----"
                            End If
                            ' Custom validation always routes to the project manager; the same
                            ' choice is forced again after the person list is bound.
                            rbProjManager.Checked = True
                        Else
                            divSubmitTo.Style.Add("display", "block")
                            divCustom.Style.Add("display", "none")
                        End If

                    Else
                        divSubmitTo.Style.Add("display", "block")
                        divCustom.Style.Add("display", "none")
                    End If
                Else
                    divSubmitTo.Style.Add("display", "block")
                    divCustom.Style.Add("display", "none")
                End If

                If Session("giAllowToApproveTEs") = False Then
                    rbApprove.Enabled = False
                    rbReject.Enabled = False
                Else
                    rbApprove.Enabled = True
                    rbReject.Enabled = True
                End If

                _ReqPage = 0

                cmbEmp.DataSource = ff_Build_ddTables("EmpVen", Session("SubmitFilterOn"),
                    UCase(Session("gs_UserID")),
                    Session("MaximumRecords"),
                    UCase(Session("gs_DataProvider")),
                    CType(Session("cnGlobal"), OleDb.OleDbConnection),
                    Session("TCSV_CurrentProjectID"),
                    Session("TCSV_CurrentEmployeeID"),
                    True)

            ElseIf Session("AJAX") = True Or Session("SIMPLEEL") = True Then

                ' Reached for SIMPLEEL without AJAX or SIMPLETE; the IDs come from the ELST_ keys
                ' instead of TCSV_.
                If Session("giELAllowPost") = False Then
                    rbApprove.Enabled = False
                    rbReject.Enabled = False
                Else
                    rbApprove.Enabled = True
                    rbReject.Enabled = True
                End If

                _ReqPage = 0

                cmbEmp.DataSource = ff_Build_ddTables("EmpVen", Session("SubmitFilterOn"),
                    UCase(Session("gs_UserID")),
                    Session("MaximumRecords"),
                    UCase(Session("gs_DataProvider")),
                    CType(Session("cnGlobal"), OleDb.OleDbConnection),
                    Session("ELST_CurrentProjectID"),
                    Session("ELST_CurrentEmployeeID"),
                    True)

            ElseIf Request.QueryString("PSubmit") <> Nothing Then

                ' The parameter is trimmed and upper-cased, so it matches "FRMREVEIWER" in any
                ' letter case but only with this exact spelling.
                If Request.QueryString("PSubmit").Trim.ToUpper = "FRMREVEIWER" Then

                    ' Approve and reject stay usable if the user holds either the timesheet
                    ' approval right or the EL posting right.
                    If Session("giAllowToApproveTEs") = False And Session("giELAllowPost") = False Then
                        rbApprove.Enabled = False
                        rbReject.Enabled = False
                    Else
                        rbApprove.Enabled = True
                        rbReject.Enabled = True
                    End If

                    _ReqPage = 0

                    cmbEmp.DataSource = ff_Build_ddTables("EmpVen", Session("SubmitFilterOn"),
                UCase(Session("gs_UserID")),
                Session("MaximumRecords"),
                UCase(Session("gs_DataProvider")),
                CType(Session("cnGlobal"), OleDb.OleDbConnection),
                Session("TCSV_CurrentProjectID"),
                Session("TCSV_CurrentEmployeeID"),
                True)

                ElseIf Request.QueryString("PSubmit").Trim.ToUpper = "FRMVENDORBILL" Then
                    ' For vendor bills no right is checked here; approve and reject are always
                    ' enabled.
                    rbApprove.Enabled = True
                    rbReject.Enabled = True
                    _ReqPage = 0
                    cmbEmp.DataSource = ff_Build_ddTables("EmpVen", Session("SubmitFilterOn"),
                            UCase(Session("gs_UserID")),
                            Session("MaximumRecords"),
                            UCase(Session("gs_DataProvider")),
                            CType(Session("cnGlobal"), OleDb.OleDbConnection),
                            Session("TCSV_CurrentProjectID"),
                            Session("TCSV_CurrentEmployeeID"),
                            True)
                End If

            ElseIf Request.QueryString("pCalledFrmPO") <> Nothing Then
                ' Only rbApprove is set for purchase orders; rbReject keeps whatever state the
                ' page markup gives it.
                If Request.QueryString("pCalledFrmPO").Trim.ToUpper = "PO" Then
                    If Session("giPurchaseOrder_AllowApprove") = False Then
                        rbApprove.Enabled = False
                    Else
                        rbApprove.Enabled = True
                    End If
                    _ReqPage = 0

                    cmbEmp.DataSource = ff_Build_ddTables("EmpVen", Session("SubmitFilterOn"),
                UCase(Session("gs_UserID")),
                Session("MaximumRecords"),
                UCase(Session("gs_DataProvider")),
                CType(Session("cnGlobal"), OleDb.OleDbConnection),
                Session("TCSV_CurrentProjectID"),
                Session("TCSV_CurrentEmployeeID"),
                True)
                End If
            ElseIf Request.QueryString("pCalledFrmVB") <> Nothing Then
                ' As for purchase orders, only approve is gated, here by the VB approval right.
                If Request.QueryString("pCalledFrmVB").Trim.ToUpper = "VB" Then
                    If Session("giVB_AllowApprove") = False Then
                        rbApprove.Enabled = False
                    Else
                        rbApprove.Enabled = True
                    End If
                    _ReqPage = 0

                    cmbEmp.DataSource = ff_Build_ddTables("EmpVen", Session("SubmitFilterOn"),
                UCase(Session("gs_UserID")),
                Session("MaximumRecords"),
                UCase(Session("gs_DataProvider")),
                CType(Session("cnGlobal"), OleDb.OleDbConnection),
                Session("TCSV_CurrentProjectID"),
                Session("TCSV_CurrentEmployeeID"),
                True)
                End If

            ElseIf Request.QueryString("pIR") <> Nothing Then
                ' This value is only trimmed, not upper-cased, so it must be exactly
                ' "InvoiceReview" in this letter case.
                If Request.QueryString("pIR").Trim = "InvoiceReview" Then
                    If Session("AllowApprove_IR") = False Then
                        rbApprove.Enabled = False
                    Else
                        rbApprove.Enabled = True
                    End If


                    _ReqPage = 0

                    cmbEmp.DataSource = ff_Build_ddTables("EmpVen", Session("SubmitFilterOn"),
                                                            UCase(Session("gs_UserID")),
                                                            Session("MaximumRecords"),
                                                            UCase(Session("gs_DataProvider")),
                                                            CType(Session("cnGlobal"), OleDb.OleDbConnection),
                                                            Session("TCSV_CurrentProjectID"),
                                                            Session("TCSV_CurrentEmployeeID"),
                                                            True)
                End If
            ElseIf Session("FROM_Workflow") = True Then
                ' Runs before the list source is set, followed by the same TCSV_-based employee
                ' list as most branches.
                fp_handleSumbitPanelWorkFlow()
                _ReqPage = 0
                cmbEmp.DataSource = ff_Build_ddTables("EmpVen", Session("SubmitFilterOn"), UCase(Session("gs_UserID")), Session("MaximumRecords"), UCase(Session("gs_DataProvider")), CType(Session("cnGlobal"), OleDb.OleDbConnection), Session("TCSV_CurrentProjectID"), Session("TCSV_CurrentEmployeeID"), True)
            End If

            ' Both value and text come from the ID column, so the list shows and returns the same
            ' string.
            cmbEmp.DataValueField = "ID"
            cmbEmp.DataTextField = "ID"
            ' Binding rebuilds the items, so the fixed "SUPERVISOR" entry below is appended only
            ' after it. If no branch set a source, the list holds no database rows and SUPERVISOR
            ' is its only bound entry.
            cmbEmp.DataBind()

            ' Allow to Submit to "SUPERVISOR"

            cmbEmp.Items.Insert(cmbEmp.Items.Count, "SUPERVISOR")

            ' Repeats the custom-validation routing so the routing code below cannot override it.
            If Session("UseCustomSubmitalValidation") = True Then
                rbProjManager.Checked = True
            Else
                Dim sSubmitTowhom As String
                Dim supervisor As String
                ' A pending value in SubmitTowhome wins and is cleared at once, so the next first
                ' load goes back to the Employee table. A user ID of SUPERVISOR always takes this
                ' path, even when the pending value is empty. Nothing in Session compares equal to
                ' "" here.
                If Session("SubmitTowhome") <> "" Or Session("gs_UserID") = "SUPERVISOR" Then
                    sSubmitTowhom = Session("SubmitTowhome")
                    Session("SubmitTowhome") = ""
                Else
                    ' Single quotes in the user ID are doubled so the ID stays inside the SQL
                    ' string literal.
                    sSubmitTowhom = gf_ExecuteQueryScalar("SELECT SubmitTo FROM Employee WHERE EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "'", CType(Session("cnGlobal"), OleDb.OleDbConnection))
                End If
                supervisor = sSubmitTowhom
                ' Routing codes: empty or 0 selects "submit to" and unlocks the person list, 1 the
                ' client manager, 2 the project manager and 3 the employee manager. Any other
                ' value leaves every routing choice unchecked.
                Select Case supervisor
                    Case "", 0
                        rbSubmitTo.Checked = True

                        cmbEmp.Enabled = True
                    Case 1
                        'Read Alert In Set option Accounting options 
                        rbClientmanager.Checked = True

                    Case 2
                        rbProjManager.Checked = True

                    Case 3
                        rbEmpManager.Checked = True

                    Case Else
                End Select
            End If




            ' The handler is called directly with no sender or event arguments, so the vendor
            ' handling it applies to the person list runs only after the list and the default
            ' route are set.
            chk_ShowVendors_CheckedChanged(Nothing, Nothing)


            addattributes()
            asEmployeeType = asSubmitType
            Me.cmbSubmitType.DataSource = Nothing
            Me.cmbSubmitType.DataSource = asEmployeeType
            Me.cmbSubmitType.DataBind()

            ' The requested workflow type must match one of the three submit types; ASP.NET throws
            ' ArgumentOutOfRangeException when SelectedValue is set to a value that is not in the
            ' bound list.
            If Session("FROM_Workflow") = True Then
                Me.cmbSubmitType.SelectedValue = Request.Params("pWorkFlowType")
            Else
                Me.cmbSubmitType.SelectedIndex = 0
            End If
            ' Budget and estimate contexts block client and project manager routing and replace
            ' any earlier approve setting with the module's own security setting.
            If Session("FROM_BUDGET") = True Or Session("FROM_ESTIMATE") = True Then
                rbClientmanager.Enabled = False
                rbProjManager.Enabled = False
                If Session("FROM_BUDGET") = True Then
                    rbApprove.Enabled = gf_GetSingleSecuritySetting(SecurityModuleID.Budget, 10)
                Else
                    rbApprove.Enabled = gf_GetSingleSecuritySetting(SecurityModuleID.Estimate, 10)
                End If
            End If

            ' Passes the session's short date-time pattern into the script, so the stamp put into
            ' txtMemo follows the user's date format.
            memoTimeStamp.Attributes.Add("OnClick", "javascript:insertTimeStamp('txtMemo','" & Session("ShortDateTimePattern") & "');")

            'CL TASK NO 227561
            fp_setCustomLabels()
        End If

    End Sub

    ' The person list serves "submit to" alone: a click on a routing or action choice switches it
    ' on or off in the browser at once, as chk_ShowVendors_CheckedChanged does on the server.
    Private Sub addattributes()
        ' The script looks the list up by ClientID, the id ASP.NET renders, because the
        ' server-side name can differ from it inside naming containers.
        For Each lrb As RadioButton In New RadioButton() {rbClientmanager, rbProjManager, rbEmpManager, rbSubmitTo, rbApprove, rbReject, rbUnSubmit}
            lrb.Attributes.Add("onclick", "javascript:document.getElementById('" & cmbEmp.ClientID & "').disabled=" & IIf(lrb Is rbSubmitTo, "false", "true") & ";")
        Next
    End Sub

End Class
