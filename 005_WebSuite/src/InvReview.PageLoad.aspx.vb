' Runs the invoice review screen's load and pre-render steps. A first request, or one flagged by
' Session("SessionExpired") = "True", builds the screen: it loads security, labels, grid layout,
' the user's saved filters and any preselection from the session or query string, and then may
' retrieve invoices. A later postback only restores the client-side list selections, refreshes the
' late-fee wording and logs email recipients. State is shared through Session (user, labels,
' expiry and preselection flags) and ViewState (late-fee label, selected invoice ids). PreRender
' then sets the late-fee and invoice-details links from the final checkbox and grid state.
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Web.UI
Imports System.Data.OleDb
Imports Microsoft.Exchange.WebServices.Data
Imports System.Collections.Generic
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization

Partial Public Class InvReview
    Inherits BasePage

#Region " Web Form Designer Generated Code "

    ''' <summary>
    ''' Order matters: a request whose Session("ID") differs from the current session ID is stopped
    ''' with the expiry message before any control is filled.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        LockScreenAfterReportViewerPDFClick()

        LockScreenAfterClick(lnkPrint, "Processing Invoice Request...", False)
        LockScreenAfterClick(lnkPDF, "Processing Invoice Request...", False)
        LockScreenAfterClick(lnkRefresh, "Processing refresh request ...", False)

        ' Runs before the session ID check, so timeout handling sees the page's ViewState on every
        ' request.
        gp_HandleSessionTimeout(ViewState)

        'new session
        If Session("ID") <> Session.SessionID Then
            ' Response.End stops the request here, so nothing below runs for a mismatched session.
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        gp_AddGlobalClientVar(Page)
        'Check whether page is postback as Expressbutton WebMethod in IR.aspx.vb postback the page
        If (Not Page.IsPostBack Or Session("SessionExpired") = "True") Then
            ' The rows dropdown is filled first because gridIR.PageSize is later read from its
            ' selected value.
            gp_FillNumofGridRowsDropdown(ddRows)

            ' Security and custom-label rights are loaded before any control text is set from
            ' them.
            Call fp_GetIRSecurity(Session("gs_UserID").ToString)
            'Check rights for custom labels
            Call fp_GetIRCustomLabel()

            ' The body is skipped when the page is rebuilt after an expired session, so restored
            ' values are not overwritten by fresh defaults.
            If Session("SessionExpired") = "False" Then   'bug #23580

                lblCompany.Text = Session("gs_CoName")
                Session("ReturnURL") = "Billing/InvReview.aspx"
                Session("IsDraft") = False

                'Jira-928
                currentDateString.Value = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
                ' The lowercased short date pattern is cut to a two-digit year for the client, for
                ' example "M/d/yyyy" becomes "m/d/yy".
                currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")

                lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/invoice_review.htm',false)")
                If lnkReverse.Enabled Then
                    ' The confirm prompt reuses the link's current text, and is added only while
                    ' the link is enabled.
                    lnkReverse.Attributes.Add("onclick", "javascript:return confirm('Do you want to " & lnkReverse.Text & " the selected invoice(s)?');")
                End If
            End If
            ' Sorting restarts on each fresh load, with no sort field and descending order.
            Session("IR_LastSortField") = ""
            Session("IR_LastSortOrder") = "DESC"
            ' The grid table is built before settings and saved user info are read, because
            ' fp_GetLastUserInfo fills the combos and filters that the grid later queries.
            fp_SetControlSizes()
            fp_CreateGridTable()
            fp_GetOtherSettings()
            fp_GetIRSettings()
            fp_GetLastUserInfo()

            If Session("SessionExpired") = "False" Then    'bug #23580
                fp_ToggleDraftInv()
                ' Page size follows the rows dropdown, which fp_GetLastUserInfo may have reset to
                ' its first entry.
                gridIR.PageSize = CInt(ddRows.SelectedValue)
                'When user navigates to IR by clicking an email link( sent from Post screen) holp down the invoice
                'number which was passed in the url and show "unprinted invoices"
                If Session("ShowSubmitted") = True Then
                    If Not Request.QueryString("ShowSubmittedInvNum") Is Nothing Then
                        If Not Request.QueryString("ShowSubmittedInvNum") = "" Then
                            ' The invoice number from the query string is stored only when present
                            ' and not empty, so an existing session value survives a bare link.
                            Session("ShowSubmittedInvNum") = Request.QueryString("ShowSubmittedInvNum")
                        End If
                    End If

                    Dim i As Integer = 0
                    If Session("ShowDraftOnly") = True Then
                        If Session("ShowDraftOnly") = True Then
                            chkDraftInv.Checked = True
                            'Sometimes multiple draft invoices gets submitted together on different date/time.So need to handle that part.
                            Dim sb2 As New System.Text.StringBuilder
                            ' When the parser reports several invoices, the box shows a count
                            ' built from i in place of the raw invoice list.
                            If fp_ParseMultipleSubmittedInvoices(sb2, i) Then
                                txtInvNo.Text = i & "Items Selected"
                            Else
                                txtInvNo.Text = Session("ShowSubmittedInvNum")
                            End If
                        End If
                    ElseIf (Session("ShowSubmittedInvNum") & "").ToString.Length > 0 Then
                        chkInv.Checked = True
                        'Sometimes multiple invoices gets submitted together on different date/time.So need to handle that part.
                        Dim sb2 As New System.Text.StringBuilder
                        If fp_ParseMultipleSubmittedInvoices(sb2, i) Then
                            txtInvNo.Text = i & "Items Selected"
                        Else
                            txtInvNo.Text = Session("ShowSubmittedInvNum")
                        End If

                        ' A late-fee invoice number, such as one containing "LF-", also turns on
                        ' the late-fee invoice filter so that invoice can appear.
                        If Session("ShowSubmittedInvNum").ToString.Contains("LF-") = True Then
                            chkShowLateFeeInv.Checked = True
                        End If

                        If Session("ShowDraftOnly") = True Then
                            chkDraftInv.Checked = True
                        End If
                    End If
                    ' Builds an approver filter for the current user, for example user ABC gives "
                    ' (ApprovedBy='ABC') ".
                    Session("ApprovedBy") = " (ApprovedBy='" & Session("gs_UserID") & "') "
                    ' The draft-only flag is cleared so the preselection is applied once and not
                    ' on later loads.
                    Session("ShowDraftOnly") = False

                End If
                fp_FloodDropDownCombos()
            End If

            Call gp_GetDefaultInvoiceNames()
            ' Invoices are fetched at load only when an invoice, project or client filter is
            ' checked, and not for the other filters alone.
            If chkInv.Checked = True Or chkProj.Checked = True Or chkClient.Checked = True Then
                fp_RetrieveInvoices(False)
            End If

            ' Runs after retrieval because fp_ImplementCustomLabels clears the selection and
            ' rebinds the grid.
            fp_ImplementCustomLabels()
            fp_FillInvNoGridColumn()
            fp_ApplyColorCode()

            ' Each text box gets key handlers that drive its matching hidden suggestion list,
            ' named in the second argument.
            txtProj.Attributes.Add("onkeyup", "javascript:GetItemsIR(this,'lbProject',event)")
            txtProj.Attributes.Add("onkeydown", "javascript:GetSelectionOnTab(this,'lbProject',event)")

            txtPM.Attributes.Add("onkeyup", "javascript:GetItemsIR(this,'lbPM',event)")

            txtClient.Attributes.Add("onkeyup", "javascript:GetItemsIR(this,'lbClient',event)")

            txtClient.Attributes.Add("onkeydown", "javascript:GetSelectionOnTab(this,'lbClient',event)")

            txtInvNo.Attributes.Add("onkeyup", "javascript:GetItemsIR(this,'lbInvNo',event)")
            txtInvNo.Attributes.Add("onkeydown", "javascript:GetSelectionOnTab(this,'lbInvNo',event)")

            txtPG.Attributes.Add("onkeyup", "javascript:GetItemsIR(this,'lbPG',event)")

            txtCG.Attributes.Add("onkeyup", "javascript:GetItemsIR(this,'lbCG',event)")

            If Session("SessionExpired") = "False" Then    'bug #23580
                txtLateFeeDate.Text = Date.Now.ToShortDateString
            End If

            ' The suggestion lists start hidden and are shown client-side by the key handlers.
            lbPM.Style("visibility") = "hidden"
            lbCG.Style("visibility") = "hidden"
            lbPG.Style("visibility") = "hidden"
            lbInvNo.Style("visibility") = "hidden"
            lbProject.Style("visibility") = "hidden"
            lbClient.Style("visibility") = "hidden"
            gp_MessageAlert(0, Page, False)
            'jira-1029-we need to keep current selected query strings alive for references
            If Session("SessionExpired") = "True" Then    'bug #23580
                ' After an expired session, the hidden selection fields are pushed back into the
                ' lists so the earlier choices still show.
                fp_keepListsAlive("hdnSelectedProjects")
                fp_keepListsAlive("hdnSelectedPM")
                fp_keepListsAlive("hdnSelectedClient")
                fp_keepListsAlive("hdnSelectedInvoices")
                fp_ApplyLateFeeLabel()
            End If

            If Request.QueryString("reminder") IsNot Nothing Then
                If Request.QueryString("reminder") = "unpostedInvoices" Then
                    chkUnprinted.Checked = True
                    chkDraftInv.Checked = False
                ElseIf Request.QueryString("reminder") = "draftInvoices" Then
                    chkDraftInv.Checked = True
                    chkUnprinted.Checked = False
                ElseIf Request.QueryString("reminder") = "submitted" Then
                    txtInvNo.Text = Request.QueryString("invNum")
                    chkInv.Checked = True
                End If
                ' Calls the refresh handler directly with no sender, so the reminder's filter is
                ' applied on this same load.
                lnkRefresh_Click(Nothing, Nothing)
            End If

            If Request.QueryString("from") IsNot Nothing AndAlso Request.QueryString("from") = "clientHistory" Then
                txtInvNo.Text = Request.QueryString("invNum")
                chkInv.Checked = True
                ' Arriving from client history always narrows the view to the one invoice number
                ' passed in the query string.
                lnkRefresh_Click(Nothing, Nothing)
            End If

        Else   'Bug# 8537-to save the alerting message
            '//JIRA -1029 as listBox contents in not reflected during the refresh of page on client side

            fp_keepListsAlive("hdnSelectedProjects")
            ' Every postback restores the lists from the hidden fields, because list changes made
            ' in the browser are not posted back as list items.
            fp_keepListsAlive("hdnSelectedPM")
            fp_keepListsAlive("hdnSelectedClient")
            fp_keepListsAlive("hdnSelectedInvoices")

            ' Reapplied on each postback; repeated calls leave the late-fee text unchanged.
            fp_ApplyLateFeeLabel()

            ' Marks the page as posted back for client-side script.
            Hdn_postback.Value = 1
            'JIRA-1208
            If hdnEmailSendTo.Value <> "" Then
                ' Recipients are logged once, then the field is cleared so the same send is not
                ' logged again on the next postback.
                WriteToEventLogFile(System.Web.HttpContext.Current.Session("gs_UserID").ToString, "Email", "Email Send To", hdnEmailSendTo.Value)
                hdnEmailSendTo.Value = ""
            End If

        End If

        ' These handlers are rebuilt on every request so the "flts" value follows the current
        ' filter checkbox, written as "True" or "False".
        lstemp.Attributes.Add("OnClick", "javascript:SwapListMatch(this,true);GetFullList('txtBx=1&ReqObj=0&CRul=True&reqtextbxName=txtPM" + "&flts=" + CStr(chkFilters.Checked) + "','divFullList','txtPM');")
        lstproj.Attributes.Add("OnClick", "javascript:SwapListMatch(this,true);GetFullList('txtBx=1&ReqObj=1&MIProjStat=true&status=false&CRul=True&reqtextbxName=txtProj" + "&flts=" + CStr(chkFilters.Checked) + "&SkipEmployeeControl=" & Session("giIR_SkipEmployeeControl") & "','divFullList','txtProj','" + "false" + "'); return false;")

        lstInvo.Attributes.Add("OnClick", "javascript:SwapListMatch(this,true);GetFullList('txtBx=11&ReqObj=1&CRul=True&reqtextbxName=txtInvNo" + "&flts=" + CStr(chkFilters.Checked) + "&SkipEmployeeControl=" & Session("giIR_SkipEmployeeControl") & "','divFullList','txtInvNo','" + "false" + "');return false;")
        lstclient.Attributes.Add("OnClick", "javascript:SwapListMatch(this,true);GetFullList('txtBx=5&ReqObj=&CRul=True&reqtextbxName=txtClient" + "&flts=" + CStr(chkFilters.Checked) + "&SkipEmployeeControl=" & Session("giIR_SkipEmployeeControl") & "','divFullList','txtClient','" + "false" + "'); return false;")


        Call fp_ImplementSecurity()
        ' Any pending change request in the session is applied by fp_change and then removed, so
        ' it runs only once.
        If Session("InvChangeParameters") <> "" Or Not IsNothing(Session("InvChangeParameters")) Then
            fp_change()
            Session("InvChangeParameters") = Nothing
        End If

        ' The multi-invoice selection formula is reset on each load.
        ViewState("IR_SelectionFormulaMultipeInv") = ""
    End Sub
#End Region

    ''' <summary>
    ''' Runs after all event handlers, so link states reflect the final draft checkbox and grid
    ''' selection.
    ''' </summary>
    Protected Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PreRender
        If chkDraftInv.Checked Then
            lnkCalLateFee.Enabled = False
        Else
            ' Outside draft mode, the late-fee link follows the session permission.
            lnkCalLateFee.Enabled = Session("AllowCreateLateFeeInvoices_IR")
        End If
        If gridIR.SelectedIndex <> -1 Then
            ' The details popup link exists only while a grid row is selected, and it passes the
            ' invoice number and record id kept in ViewState.
            LinkInvoiceDetails.Attributes.Add("href", "JavaScript:var Nwnd= window.open('../Billing/InvoiceDetails.aspx?InvoiceNo=" & ViewState("fs_InvoiceNo") & "&LinkedRecordID=" & ViewState("lsTransID") & "','InvoiceDetails','status=0,top=230,left=212,toolbar=0,height=850,scrollbars=0,resizable=0, width=920');Nwnd.focus();")
        Else
            LinkInvoiceDetails.Attributes.Remove("href")
        End If
    End Sub
    ''' <summary>
    ''' Grid columns are addressed by fixed position (4, 5, 10, 19, 35 to 39), so reordering gridIR
    ''' columns would put these headers on the wrong columns.
    ''' </summary>
    Private Sub fp_ImplementCustomLabels()
        Label1.Text = Session("gs_Project_CusLabels_0").ToString & ":"
        Label2.Text = Session("Client_CustomLabel").ToString & ":"
        Label5.Text = Session("Client_CustomLabel").ToString & " Group:"
        Label4.Text = Session("gs_Project_CusLabels_0").ToString & " Group:"
        Label3.Text = Session("gs_Project_CusLabels_0").ToString & " Mgr:"
        gridIR.Columns.Item(4).HeaderText = Session("gs_Project_CusLabels_0").ToString & " ID"
        gridIR.Columns.Item(5).HeaderText = Session("gs_Project_CusLabels_0").ToString & " Name"
        gridIR.Columns.Item(10).HeaderText = Session("Client_CustomLabel").ToString & " ID"
        gridIR.Columns.Item(19).HeaderText = Session("gs_Project_CusLabels_0").ToString & " Manager"
        gridIR.Columns.Item(35).HeaderText = Session("gs_IR_CustLabel_1")
        gridIR.Columns.Item(36).HeaderText = Session("gs_IR_CustLabel_2")
        gridIR.Columns.Item(37).HeaderText = Session("gs_IR_CustLabel_3")
        gridIR.Columns.Item(38).HeaderText = Session("gs_IR_CustLabel_4")
        gridIR.Columns.Item(39).HeaderText = Session("gs_IR_CustLabel_5")

        lnkClientFilters.Text = Session("Client_CustomLabel").ToString & " Filter"
        lnkProjFilter.Text = Session("gs_Project_CusLabels_0").ToString & " Filter"

        fp_ApplyLateFeeLabel()

        'Bug 12701 Unselect grid when no invoice is bet populated
        gridIR.SelectedIndex = -1
        'even if no records got pulled in ,column header text and data set needs to be set to the grid to remove the default [Column0] text
        gridIR.DataBind()
    End Sub
    ' Puts the company's late-fee label into the late-fee controls. Called again, it changes
    ' nothing more, even where the label itself holds "Late Fee".
    Private Sub fp_ApplyLateFeeLabel()
        lblLateFeeUpTo.Text = fp_ReplaceLateFeeLabel(lblLateFeeUpTo.Text)
        lnkCalLateFee.Text = fp_ReplaceLateFeeLabel(lnkCalLateFee.Text)
        lnkCalLateFee.ToolTip = fp_ReplaceLateFeeLabel(lnkCalLateFee.ToolTip)
        chkShowLateFeeInv.Text = fp_ReplaceLateFeeLabel(chkShowLateFeeInv.Text)
    End Sub
    ''' <summary>
    ''' The text is returned unchanged when the label itself contains "Late Fee" and is already
    ''' present; otherwise every "Late Fee" is replaced with the label. With label "Penalty", "Calc
    ''' Late Fee" becomes "Calc Penalty". With label "Late Fee Charge", "Show Late Fee Charge Inv"
    ''' is kept as is, where a plain replace would double the word "Charge".
    ''' </summary>
    Private Function fp_ReplaceLateFeeLabel(ByVal sText As String) As String
        Dim sLabel As String = CStr(ViewState("Company_CL_LateFee"))
        If Not String.IsNullOrEmpty(sLabel) AndAlso sLabel.Contains("Late Fee") AndAlso sText.Contains(sLabel) Then
            Return sText
        End If
        Return sText.Replace("Late Fee", sLabel)
    End Function
    ''' <summary>
    ''' Draft mode unchecks and disables the printed, unprinted and status filters and renames the
    ''' mark-printed link. Otherwise only the process-and-preview link is hidden, and the disabled
    ''' filters are not re-enabled here.
    ''' </summary>
    Private Sub fp_ToggleDraftInv()
        If chkDraftInv.Checked Then
            chkPrinted.Checked = False
            chkPrinted.Enabled = False

            chkUnprinted.Checked = False
            chkUnprinted.Enabled = False

            chkISC.Checked = False
            chkISC.Enabled = False

            chkISO.Checked = False
            chkISO.Enabled = False
            lnkMarkPrinted.Text = "Process Invoice"
            lnkMarkPrinted.ToolTip = "Click to Process Selected Draft Invoice(s)"
        Else
            lnkProcessAndPreview.Visible = False
        End If

    End Sub
    Private Sub fp_GetLastUserInfo()
        Dim sUserSettings As String
        Dim sInstr(), sCurrentUser As String
        'handle error
        On Error Resume Next

        ' Open or unprinted mode ignores saved settings and checks only the status box named in
        ' Session("ShowInvoiceType").
        If Session("ShowOpenUnPrinted") = True Then
            If Session("SessionExpired") = "False" Then    'bug #23580
                chkDated.Checked = False
                txtDateFrom.Text = Date.Now.ToShortDateString
                txtDateTo.Text = Date.Now.ToShortDateString
                txtLateFeeDate.Text = Date.Now.ToShortDateString
                ddRows.SelectedIndex = 0
                chkFilters.Checked = False
            End If
            Call fp_FillInvoiceCombos(chkDraftInv.Checked)
            fp_FloodDropDownCombos()

            If Session("ShowInvoiceType").ToString = "OPEN" Then
                chkISO.Checked = True
            Else
                If Session("ShowInvoiceType").ToString = "UNPRINTED" Then
                    chkUnprinted.Checked = True
                End If
            End If
        Else
            sCurrentUser = UCase(Session("gs_UserID"))
            ' Saved settings are kept per user, with the user ID in upper case, as one
            ' comma-separated string.
            sUserSettings = gf_GetSettings(Session("cnGlobal"), "IR_DisplaySettings", "0", True, sCurrentUser, False)

            sInstr = Split(sUserSettings, ",")
            ' Four or more entries count as saved settings. Entries 0 to 11 are flag/value pairs
            ' for the invoice, project, client, client group, project group and manager filters,
            ' and a value of "N" skips that filter.
            If UBound(sInstr) > 2 Then
                Call fp_FillInvoiceCombos(chkDraftInv.Checked)
                fp_FloodDropDownCombos()  ' bug# 6181
                If sInstr(1) <> "N" Then
                    ' Only the invoice filter passes True as the last argument; the other five
                    ' pass False.
                    gp_SetFilterSettings(chkInv, lbInvNo, txtInvNo, CBool(sInstr(0)), sInstr(1), True)
                End If

                If sInstr(3) <> "N" Then
                    gp_SetFilterSettings(chkProj, lbProject, txtProj, CBool(sInstr(2)), sInstr(3), False)
                End If
                If sInstr(5) <> "N" Then
                    gp_SetFilterSettings(chkClient, lbClient, txtClient, CBool(sInstr(4)), sInstr(5), False)
                End If
                If sInstr(7) <> "N" Then
                    gp_SetFilterSettings(chkCG, lbCG, txtCG, CBool(sInstr(6)), sInstr(7), False)
                End If
                If sInstr(9) <> "N" Then
                    gp_SetFilterSettings(chkPG, lbPG, txtPG, CBool(sInstr(8)), sInstr(9), False)
                End If
                If sInstr(11) <> "N" Then
                    gp_SetFilterSettings(chkPM, lbPM, txtPM, CBool(sInstr(10)), sInstr(11), False)
                End If
                If Session("SessionExpired") = "False" Then    'bug #23580
                    ' Entries 12 to 30 hold dates, status flags, the late-fee date and flag,
                    ' filters, dated, and the six filter texts; entries 21 and 22 are not read
                    ' here.
                    txtDateFrom.Text = sInstr(12)
                    txtDateTo.Text = sInstr(13)
                    chkISC.Checked = sInstr(14)
                    chkISO.Checked = sInstr(15)
                    chkUnprinted.Checked = CBool(sInstr(16))
                    chkPrinted.Checked = CBool(sInstr(17))
                    chkDraftInv.Checked = CBool(sInstr(18))
                    txtLateFeeDate.Text = sInstr(19)
                    chkLateFee.Checked = CBool(sInstr(20))
                    chkFilters.Checked = CBool(sInstr(23))
                    chkDated.Checked = CBool(sInstr(24))
                    txtInvNo.Text = sInstr(25)
                    txtProj.Text = sInstr(26)
                    txtClient.Text = sInstr(27)
                    txtPM.Text = sInstr(28)
                    txtPG.Text = sInstr(29)
                    txtCG.Text = sInstr(30)
                End If
            Else
                If Session("SessionExpired") = "False" Then    'bug #23580
                    ' With no usable saved settings, dates default to today and the rows and
                    ' filter controls to their first or unchecked state.
                    txtDateFrom.Text = Date.Now.ToShortDateString
                    txtDateTo.Text = Date.Now.ToShortDateString
                    txtLateFeeDate.Text = Date.Now.ToShortDateString
                    ddRows.SelectedIndex = 0
                    chkFilters.Checked = False
                    Call fp_FillInvoiceCombos(chkDraftInv.Checked)
                    fp_FloodDropDownCombos()
                End If
            End If

        End If
    End Sub

End Class
