' Handles the billing review page's start of request and the rebuild of its grid. Page_Load checks
' the session, and on first load it sets up the form, the view-by list, the user's rights and the
' last filters. On every load it sets the date boxes and their visibility, and a memorized-invoice
' call then builds and processes invoices without user input. cmdBegin_Click rebuilds the shared
' table f_dtBillingReview from scratch: fp_CreateDataStructure shapes it, fp_GenerateBills fills
' it, and it is bound to gridBR before unapproved time and expense are reported. fp_GetBRSecurity
' writes rights into session keys, one of which Page_PreRender puts into client script, and
' disables the links the user may not use.
Imports System.Web
Imports System.Web.Services
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.DataVisualization.Charting

Partial Public Class br
    Inherits BasePage


    ''' <summary>
    ''' Start of every request: the session check, then the tax ceilings (page values, needed by each
    ''' request that builds or processes); on first load the form's other settings and its empty grid
    ''' (a post-back keeps the grid's rows), the review's own ID, rights, the user's last filters and
    ''' the lock check. The dates follow the period on every load. Called
    ''' from a memorized invoice (pCalledFromMI), the project named by ID is billed up to the
    ''' scheduled date, as a draft when ProcessAsDraft asks.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        gp_HandleSessionTimeout(ViewState)
        ' A stored ID that differs from the live session ID means the session has expired.
        ' Response.End stops the request, so nothing below it runs.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        gp_AddGlobalClientVar(Page)
        If Not IsPostBack Then
            subInitiliazeForm()
            ' The GUID is created once per session and kept across later first loads, so every
            ' visit in the same session shares it.
            If Session("BR_SessionGUID") Is Nothing Then Session("BR_SessionGUID") = Guid.NewGuid().ToString()
            gp_FillNumofGridRowsDropdown(ddRows)
            ' The view-by texts are the ones fp_GenerateBills compares, in the order fp_FillFromToAjaxText reads.
            Dim sClient As String = Session("Client_CustomLabel") & "", sProject As String = Session("gs_Project_CusLabels_0") & ""
            ' The resulting indices are 0 client, 1 project, 2 project manager, 3 client group, 4
            ' project group, 5 project manager group, 6 client manager and 7 Contract Type.
            ' Page_Load tests index 1 and Page_PreRender tests indices 4 and 7.
            For Each sView As String In {sClient, sProject, sProject & " Manager", sClient & " Group", sProject & " Group", sProject & " Manager Group", sClient & " Manager", "Contract Type"}
                cmbViewBy.Items.Add(sView)
            Next
            ' Rights are read before the last filters and the lock check, so a user without access
            ' is stopped by Response.End before either of them runs.
            fp_GetBRSecurity(Session("gs_UserID"))
            fp_GetLastUserInfo()
            fp_IsBRLocked()
            fp_FillFromToAjaxText()
        Else
            ' On first load the ceilings are read inside subInitiliazeForm, so both branches leave
            ' them loaded for this request.
            fp_GetCeilingTaxSettings()
        End If
        If Request.QueryString("pCalledFromMI") IsNot Nothing AndAlso Not IsPostBack Then
            ' Index 1 is the project entry in the list built above, so the ID range names a single
            ' project.
            cmbViewBy.SelectedIndex = 1
            txtIDFrom.Text = Request.QueryString("ID")
            txtIDTo.Text = txtIDFrom.Text
            cmbPeriod.SelectedValue = "Custom"
            ' The Custom period makes fp_SetDateTextBoxVisibility show both date boxes. The dates
            ' come from fp_SetDateForAutoBilling here instead of fp_FillDateTextBox.
            fp_SetDateForAutoBilling()
        Else
            fp_FillDateTextBox()
        End If
        ' This runs after the dates are filled, so its first-load fallbacks only fill boxes that
        ' the earlier calls left blank.
        fp_SetDateTextBoxVisibility()
        If Request.QueryString("pCalledFromMI") IsNot Nothing AndAlso Not IsPostBack Then
            ' Passing True skips the unapproved time and expense confirm, so the rebuilt grid goes
            ' straight on to fp_ProcessInvoices.
            cmdBegin_Click(True)
            ' Only the text 0 turns draft off. With the parameter missing, Nothing & "" gives an
            ' empty string, which is not "0", so the invoices are processed as drafts.
            fb_DraftInvoice = (Request.QueryString("ProcessAsDraft") & "" <> "0")
            fp_ProcessInvoices()
        End If
    End Sub

    ''' <summary>
    ''' Runs only on first load: it shapes the grid table, loads the tax ceilings and applies two
    ''' stored settings.
    ''' </summary>
    Private Sub subInitiliazeForm()

        Try


            ' The columns must exist before the grid is bound. An exception anywhere in this block
            ' is logged and not rethrown, so the steps after the failing one are skipped for this
            ' load.
            fp_CreateDataStructure() 'Create Structure of Data table.

            fp_GetCeilingTaxSettings()


            ' The setting defaults to False when absent. When it is on, the period starts as As
            ' Of, which fp_SetDateTextBoxVisibility shows as a single to-date box.
            If CBool(gf_GetSettings(CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection), "FRMBILLREV_BILLINGTHROUGH", "False", False, "", False)) Then
                cmbPeriod.Text = "As Of"
            End If

            ' Kept in ViewState so that post-backs still see the value without reading the setting
            ' again.
            Me.ViewState("skipWUDXtraTE") = CBool(gf_GetSettings(CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection), "FRMBILLREV_WUD_XTRATIME", "0", False, "", False))

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub


    Private Sub fp_SetDateTextBoxVisibility()

        ' This applies only on first load and only with the billing-through setting. An empty from
        ' date takes the session's from date, and an empty to date takes today.
        If IsPostBack = False Then
            If CBool(gf_GetSettings(CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection), "FRMBILLREV_BILLINGTHROUGH", "False", False, "", False)) Then
                If txtDateFrom.Text = "" Then txtDateFrom.Text = Session("gd_FromDate")
                If txtDateTo.Text = "" Then txtDateTo.Text = Now.ToShortDateString()
            End If
        End If

        ' The period match ignores case. As Of shows only the to-date box, placed at 720px. Custom
        ' shows both boxes with the to-date at 838px. Every other period hides both boxes and
        ' their labels.
        If cmbPeriod.Text.ToUpper = "AS OF" Then
            txtDateFrom.Style.Add("display", "none")
            txtDateFrom.Style.Add("visibility", "hidden")

            txtDateTo.Style.Add("display", "block")
            txtDateTo.Style.Add("visibility", "visible")

            txtDateTo.Style.Add("left", "720px")

            lblDateFrom.Style.Add("display", "none")
            lblDateTo.Style.Add("display", "none")

        ElseIf cmbPeriod.Text.ToUpper = "CUSTOM" Then
            txtDateFrom.Style.Add("display", "block")
            txtDateFrom.Style.Add("visibility", "visible")

            txtDateTo.Style.Add("display", "block")
            txtDateTo.Style.Add("visibility", "visible")

            txtDateTo.Style.Add("left", "838px")

            lblDateFrom.Style.Add("display", "block")
            lblDateTo.Style.Add("display", "block")

        Else
            txtDateFrom.Style.Add("display", "none")
            txtDateFrom.Style.Add("visibility", "hidden")

            txtDateTo.Style.Add("display", "none")
            txtDateTo.Style.Add("visibility", "hidden")

            lblDateFrom.Style.Add("display", "none")
            lblDateTo.Style.Add("display", "none")
        End If
    End Sub


    ''' <summary>
    ''' Turns the user's stored Billing Review rights into session flags and link states, and ends
    ''' the request if the user may not use the page at all.
    ''' </summary>
    Private Sub fp_GetBRSecurity(ByVal UID As String)
        ' Get this user Security rights for Billing Review 
        ' -------------------------------------------------------
        If (Session("MainSecurity_BR") = False) Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        Dim ls_Temp As String
        Dim I As Short
        Dim li_Count As Short
        ' Fourteen slots, indices 0 to 13. Each starts as 1, so a flag missing from the stored
        ' string counts as allowed.
        Dim lArr_Options(13) As Byte

        ' Every right starts True, so when gb_SecurityOn is not True the block below is skipped
        ' and all rights stay granted.
        Session("AllowToUse_BR") = True 'Initialize so Control will work.       
        Session("AllowUpdate_BR") = True 'Initialize so Control will work.        
        Session("AllowToBill_BR") = True 'Initialize so Control will work.        
        Session("ViewTD_BR") = True 'Initialize so Control will work.        
        Session("AllowBillOtherMgrs_BR") = True 'Initialize so Control will work.        
        Session("ViewExpDetails_BR") = True 'Initialize so Control will work.                
        Session("UpdateMemo_BR") = True 'Initialize so Control will work.
        Session("AllowPrintProc_BR") = True 'Initialize so Control will work.        
        Session("AllowPrint_BR") = True 'Initialize so Control will work.                
        Session("ApplyRetainer_BR") = True 'Initialize so Control will work.
        Session("ApplyDiscount_BR") = True 'Initialize so Control will work.        
        Session("AllowCreateDraftInv_BR") = True

        Session("giBR_SkipEmployeeControl") = True 'Initialize so Control will work.        
        li_Count = 0

        For I = 0 To 13
            ' The string 1 converts implicitly to the byte 1.
            lArr_Options(I) = "1"
        Next

        If Session("gb_SecurityOn") = True Then
            ls_Temp = gf_GetSecuritySettings(SecurityModuleID.BillingReview, UID, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection), True, False)

            'May 3, 2004 - these lines are a historical artifact of data being doubled in the database.
            'No harm in keeping them - will not affect if the data is no longer doubled. But, should
            'be removed eventually.
            ls_Temp = ls_Temp.Replace("||", "|1|")
            ' Replace works left to right without overlap, so one pass turns ||| into |1|| and the
            ' next pass turns it into |1|1|. Repeating the pass fills runs of empty fields with 1.
            ls_Temp = ls_Temp.Replace("||", "|1|")
            ls_Temp = ls_Temp.Replace("||", "|1|")

            ' Mid from position 2 with length minus 2 drops both the first and the last character,
            ' so |1|0|1| (7 characters) becomes 1|0|1.
            If Microsoft.VisualBasic.Left(ls_Temp, 1) = "|" Then
                ls_Temp = Microsoft.VisualBasic.Mid(ls_Temp, 2, ls_Temp.Length - 2)
            End If

            ' Flags are single characters separated by pipes, so stepping by 2 reads positions 0,
            ' 2 and 4. For example, 1|0|1 fills slots 0, 1 and 2 with 1, 0 and 1.
            For I = 0 To (Len(Trim(ls_Temp)) - 1) Step 2       ' Load the Billing Review values from string to array.

                Try
                    'Set to 1 in case do not exist
                    lArr_Options(li_Count) = "1"

                Catch
                End Try
                ' A flag past slot 13 raises an index error, and a non-digit character fails the
                ' byte conversion. Both errors are swallowed, and the slot keeps its 1 when it
                ' exists.
                Try
                    lArr_Options(li_Count) = ls_Temp.Substring(I, 1)
                Catch
                End Try
                li_Count = li_Count + 1
            Next

            'Now process the array
            If lArr_Options(0) = 0 Then Session("AllowToUse_BR") = False
            ' A denied usage right ends the request before the remaining flags are applied.
            If Session("AllowToUse_BR") = False Then
                Me.MaintainScrollPositionOnPostBack = False
                Response.Write(gs_SecurityPermissionMessage)
                Response.End()
            End If

            If lArr_Options(1) = 0 Then Session("AllowUpdate_BR") = False
            If lArr_Options(2) = 0 Then Session("AllowToBill_BR") = False
            If lArr_Options(3) = 0 Then Session("ViewTD_BR") = False
            If lArr_Options(4) = 0 Then Session("AllowBillOtherMgrs_BR") = False
            If lArr_Options(5) = 0 Then Session("ViewExpDetails_BR") = False
            If lArr_Options(6) = 0 Then Session("UpdateMemo_BR") = False
            If lArr_Options(7) = 0 Then Session("AllowPrintProc_BR") = False
            If lArr_Options(8) = 0 Then Session("AllowPrint_BR") = False
            If lArr_Options(9) = 0 Then Session("ApplyRetainer_BR") = False
            If lArr_Options(10) = 0 Then Session("ApplyDiscount_BR") = False
            If lArr_Options(11) = 0 Then Session("AllowCreateDraftInv_BR") = False


            ' The BAS and LITE flavors always skip employee control, whatever slot 12 holds. Other
            ' flavors take the choice from slot 12, where 0 means employee control is not skipped.
            If Session("gs_ProdFlavor") = "BAS" OrElse Session("gs_ProdFlavor") = "LITE" Then
                Session("giBR_SkipEmployeeControl") = True
            Else
                If lArr_Options(12) = 0 Then
                    Session("giBR_SkipEmployeeControl") = False
                Else
                    Session("giBR_SkipEmployeeControl") = True
                End If
            End If

            If Session("AllowToBill_BR") = False Then

                lnkProcess.Enabled = False
                lnkProcessDraft.Enabled = False
            End If

            If Session("AllowPrint_BR") = False Then

                lnkPrint.Enabled = False

            End If

            ' This runs after the billing check, so the draft right alone decides the draft link's
            ' final enabled state.
            If Session("AllowCreateDraftInv_BR") = False Then
                lnkProcessDraft.Enabled = False
            Else
                lnkProcessDraft.Enabled = True
            End If

        End If

        ' These four values are read outside the gb_SecurityOn block, so they are stored on every
        ' call whether security is on or not.
        Me.ViewState("AllowXtraTE") = gf_GetSingleSecuritySetting(SecurityModuleID.TimeEntry, 42)

        Me.ViewState("AllowXtraEL") = gf_GetSingleSecuritySetting(SecurityModuleID.ExpenseLog, 42)

        Me.ViewState("AllowEditApprovedTE") = gf_GetSingleSecuritySetting(SecurityModuleID.TimeEntry, 16)

        Me.ViewState("AllowEditApprovedEL") = gf_GetSingleSecuritySetting(SecurityModuleID.ExpenseLog, 15)

        ' -------------------------------------------------------

    End Sub
    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Handlers are attached on every render, so they follow the view-by choice current at that
        ' moment. On blur the lstMatch list is hidden.
        txtIDFrom.Attributes.Add("onkeyup", "javascript:GetItemsBR(this,'cmbViewBy',event)")
        txtIDFrom.Attributes.Add("autocomplete", "off")
        txtIDFrom.Attributes.Add("onblur", "javascript:hideListboxBR('lstMatch','txtIDFrom')")

        txtIDTo.Attributes.Add("onkeyup", "javascript:GetItemsBR(this,'cmbViewBy',event)")
        txtIDTo.Attributes.Add("autocomplete", "off")
        txtIDTo.Attributes.Add("onblur", "javascript:hideListboxBR('lstMatch','txtIDTo')")
        ' Index 7 is Contract Type. Its list links toggle the ID box between * and empty, then
        ' query the matches. Other views open the full list with giBR_SkipEmployeeControl written
        ' into the script.
        If cmbViewBy.SelectedIndex = 7 Then
            lnkListIDFrom.Attributes.Add("onclick", "javascript:if(document.getElementById('txtIDFrom').value=='*') document.getElementById('txtIDFrom').value=''; else{ document.getElementById('txtIDFrom').value='*'; document.getElementById('txtIDFrom').focus();} GetItemsBR(document.getElementById('txtIDFrom'),'cmbViewBy',event);")
            lnkListIDTo.Attributes.Add("onclick", "javascript:if(document.getElementById('txtIDTo').value=='*') document.getElementById('txtIDTo').value=''; else{ document.getElementById('txtIDTo').value='*';document.getElementById('txtIDTo').focus();} GetItemsBR(document.getElementById('txtIDTo'),'cmbViewBy',event)")
        Else
            lnkListIDTo.Attributes.Add("onclick", "javascript:GetFullList(SetList('txtIDTo','cmbViewBy','" & Session("giBR_SkipEmployeeControl") & "'),'divFullList','txtIDTo',false);")
            lnkListIDFrom.Attributes.Add("onclick", "javascript:GetFullList(SetList('txtIDFrom','cmbViewBy','" & Session("giBR_SkipEmployeeControl") & "'),'divFullList','txtIDFrom',false);")
        End If

        Dim ls_ProjID As String = ""

        If cmbViewBy.SelectedIndex = 4 Then ls_ProjID = txtIDFrom.Text
        ' The journal opens for the ID as posted in txtIDFrom, URL-escaped. Returning false keeps
        ' the click from posting back.
        lnkViewjournal.Attributes.Add("onClick", "javascript:var Nwnd=window.open('../Project/ProjectJournal.aspx?jProjectID=" & System.Uri.EscapeDataString(Request.Params("txtIDFrom") & "") & "&ViewBy=4','BillingJournal','status=0,top=50,left=50,toolbar=0,width=980,height=650,scrollbars=0,resizable=0');  Nwnd.focus(); return false;")

    End Sub

    Protected Sub lnkRefresh_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkRefresh.Click
        fp_Refresh()
    End Sub

    Private Sub fp_Refresh()
        ' Display settings are saved before the rebuild. subAutoApplyRetainer runs after
        ' cmdBegin_Click, so it sees the rebuilt table.
        fp_SaveDisplaySettings()

        cmdBegin_Click()

        subAutoApplyRetainer(False)

        ' The modified-expense markers in ViewState and session are cleared, because the rows they
        ' referred to were replaced by the rebuild.
        ViewState("ExpenseModified") = ""

        Session("RowsWithModifiedExp") = ""

        fp_FillFromToAjaxText()

    End Sub

    ''' <summary>
    ''' Rebuilds the review grid from scratch. Unless the caller passes True, it asks the user about
    ''' unapproved time and expense counted during the build.
    ''' </summary>
    Public Sub cmdBegin_Click(Optional ByVal pMessageDisplayed As Boolean = False)

        ' Resizing to one element drops the client retainer amounts gathered by the previous
        ' build.
        ReDim fd_ClientRetainerMinus(0)
        ReDim fs_ClientRetainerMinusClient(0)

        ' A fresh table is needed because fp_CreateDataStructure adds its columns again, and a
        ' duplicate column name would throw.
        f_dtBillingReview = Nothing
        f_dtBillingReview = New DataTable
        gridBR.DataSource = Nothing

        Session("ResetTEEL") = True

        Session("BR_TEDProjectID") = Nothing

        fp_CreateDataStructure()

        'Populate billing review grid from source tables and save works.
        fp_GenerateBills()

        gridBR.DataSource = f_dtBillingReview
        gridBR.DataBind()

        ' When there are rows, the client is told the buffer is dirty, both through txtBufferState
        ' and through the isBufferDirty script variable.
        If Not f_dtBillingReview Is Nothing AndAlso f_dtBillingReview.Rows.Count > 0 Then
            txtBufferState.Value = "-1"
            Page.ClientScript.RegisterStartupScript(GetType(br), "MakeBRBufferDirty", "<script language=Javascript> isBufferDirty = -1; gi_DirtyBufferCustomMessageNum = 2; </script>")
        End If

        Dim ls_UnapprovedTEAndExp As String = ""
        'Check if the TE is in any way unapproved. If so, display a msg box prior to starting billing.

        If (fs_UnApprovedTE = "" Or fs_UnApprovedTE = "0") Then

        Else

            ls_UnapprovedTEAndExp = CStr(Session("gs_MyProductName") & " found " & fs_UnApprovedTE & " Un-Approved Time Records that are within the time")
            ls_UnapprovedTEAndExp = ls_UnapprovedTEAndExp & " period that you are billing for. Time entries must be Approved before they can be"
            ls_UnapprovedTEAndExp = ls_UnapprovedTEAndExp & " processed for billing."
            fs_UnApprovedTE = ""

        End If

        ' The expense text stands alone when no time text was built. When time text exists, the
        ' expense text is appended after a line break with the word also.
        If (fs_UnApprovedEL = "" Or fs_UnApprovedEL = "0") Then

        ElseIf ls_UnapprovedTEAndExp = "" Then
            ls_UnapprovedTEAndExp = ls_UnapprovedTEAndExp & vbCrLf

            ls_UnapprovedTEAndExp = CStr(Session("gs_MyProductName") & " found " & fs_UnApprovedEL & " Un-Approved Expense Record(s) that are within the time")
            ls_UnapprovedTEAndExp = ls_UnapprovedTEAndExp & " period that you are billing for. Expense entries must be Approved before they can be"
            ls_UnapprovedTEAndExp = ls_UnapprovedTEAndExp & " processed for billing" & vbCrLf
        Else
            ls_UnapprovedTEAndExp = ls_UnapprovedTEAndExp & vbCrLf

            ls_UnapprovedTEAndExp = ls_UnapprovedTEAndExp + (Session("gs_MyProductName") & " also found " & fs_UnApprovedEL & " Un-Approved Expense Record(s) that are within the time")
            ls_UnapprovedTEAndExp = ls_UnapprovedTEAndExp & " period that you are billing for." & vbCrLf
        End If

        ' Cleared here so the counts from this build do not carry into a later one.
        fs_UnApprovedTE = ""
        fs_UnApprovedEL = ""

        ' Callers passing True, as Page_Load's memorized-invoice path does, get no confirm and no
        ' saved settings.
        If pMessageDisplayed = False Then
            If ls_UnapprovedTEAndExp <> String.Empty Then
                Dim ls_str As String

                ' The current filters are joined by Chr(254) in this order: view-by index, ID
                ' from, ID to, period index, date from, date to. Anything that splits ls_settings
                ' depends on this order.
                ls_str = CStr(cmbViewBy.SelectedIndex)                 'increment for version
                ls_str = ls_str & Chr(254) & txtIDFrom.Text
                ls_str = ls_str & Chr(254) & txtIDTo.Text
                ls_str = ls_str & Chr(254) & cmbPeriod.SelectedIndex   'Increment for version
                ls_str = ls_str & Chr(254) & txtDateFrom.Text
                ls_str = ls_str & Chr(254) & txtDateTo.Text

                Session("ls_settings") = ls_str

                ls_UnapprovedTEAndExp &= vbCrLf & "Click OK to view Un-Approved Time and Expense records."

                ' The text is JavaScript-encoded because it goes into client script and contains
                ' line breaks.
                BQJavaScriptGlobalLib.Confirm(HttpUtility.JavaScriptStringEncode(ls_UnapprovedTEAndExp), "hid_ShowUnapprovedTEEL", "Billing Review", "Ok", "Cancel", "false")

                Session("MessageDisplayed") = True


            End If
        End If

        ' Rights are applied again after binding, so the link states match the user's rights on
        ' the rebuilt grid. With no rows this step is skipped.
        If gridBR.Rows.Count > 0 Then
            fp_GetBRSecurity(Session("gs_UserID"))
        End If

        fb_TEDetailsClicked = False
        fb_ELDetailsClicked = False

        ' When fb_DeleteJournalEntries is set, every ProjectJournal row whose LinkID ends in {} is
        ' deleted.
        If fb_DeleteJournalEntries Then
            Dim lst_Temp As String
            lst_Temp = "DELETE FROM ProjectJournal WHERE LinkID Like '%{}'"
            gf_ExecuteQuery(CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection), lst_Temp)
        End If

    End Sub

    Private Sub fp_CreateDataStructure()
        ' Adding a column name that already exists throws, so this must run on a table without
        ' these columns, as cmdBegin_Click provides by creating a new one.
        f_dtBillingReview.Columns.Add("G", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("Inv", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("ProjectPONum", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("ProjectID", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("Description", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("ContractType", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("ContractAmount", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("DueDate", System.Type.GetType("System.DateTime"))
        f_dtBillingReview.Columns.Add("AmtBilled", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("AmtPaid", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("AmtOwed", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("Hrs", System.Type.GetType("System.Single"))
        f_dtBillingReview.Columns.Add("AmtBillable", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("Exp", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("RetPaid", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("RetApply", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("RetAvail", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ClientRetAvail", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ParentProjectRetAvail", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("RootProjectID", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("Discount", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("Retainer", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("RetainageAmt", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("RetainageTillDate", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("MaxRetainageAmt", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("FixedFeeAmt", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("AmtNextDue", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("Bill", System.Type.GetType("System.Boolean"))
        f_dtBillingReview.Columns.Add("Joint", System.Type.GetType("System.Boolean"))
        f_dtBillingReview.Columns.Add("ClientID", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("ParentProject", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("PhaseDescription", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("ProjectStatus", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("ProjMgr", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("ClassID", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("Row", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("BillSched", System.Type.GetType("System.Boolean"))
        f_dtBillingReview.Columns.Add("BSDCounter", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("Memo", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("Memo2", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("FixedFeeAmtBilledtoDate", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ServiceAmt", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ExpAmt", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ServiceTaxAmt", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ExpTaxAmt", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ProjJointFlag", System.Type.GetType("System.Boolean"))
        f_dtBillingReview.Columns.Add("InvDate", System.Type.GetType("System.DateTime"))
        f_dtBillingReview.Columns.Add("CliConID", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("MainServiceTaxAmt", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("MainExpenseTaxAmt", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("MST", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("MET", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("TermID", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("PercentComplete", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("TotalLabour", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("TotalExpense", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ServiceAmtBilledtoDate", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ExpAmtBilledtoDate", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ServiceTaxAmtBilledtoDate", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("MSTBilledToDate", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("METBilledToDate", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ExpTaxAmtBilledToDate", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("TaxAmt", System.Type.GetType("System.Double"))

        f_dtBillingReview.Columns.Add("ExtraAmount", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ExtraAmountBilledToDate", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ExtraTaxAmount", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ExtraExpAmount", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ExtraExpTaxAmount", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ExtraTaxAmtBilledToDate", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ExtraExpAmountBilledToDate", System.Type.GetType("System.Double"))
        f_dtBillingReview.Columns.Add("ExtraExpTaxAmtBilledToDate", System.Type.GetType("System.Double"))

        f_dtBillingReview.Columns.Add("CurrencyID", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("ARAccountID", System.Type.GetType("System.String"))
        f_dtBillingReview.Columns.Add("IncomeAccountID", System.Type.GetType("System.String"))

        ' Computed by the DataTable itself. Example: ContractAmount 10000, AmtBilled 3000,
        ' AmtNextDue 1000, every subtracted amount 0, and Discount and Retainer "0" give (4000 /
        ' 10000) * 100 = 40. A ContractAmount of 0 or less gives NULL instead of dividing.
        f_dtBillingReview.Columns.Add("BillablePercent", System.Type.GetType("System.Double"), "IIf(ContractAmount > 0,(((AmtBilled+AmtNextDue-MSTBilledToDate-METBilledToDate-FixedFeeAmtBilledtoDate-ExtraExpAmountBilledToDate-ExtraExpTaxAmtBilledToDate-ExtraAmountBilledToDate-ExtraTaxAmount-ExtraExpAmount-ExtraExpTaxAmount-ExtraAmount-MainExpenseTaxAmt-MainServiceTaxAmt-FixedFeeAmt+Convert(Discount, 'System.Double')+Convert(Retainer, 'System.Double'))/ContractAmount)*100) , NULL)")

        If Session("gs_Project_CusLabels_0") & "" <> "" Then
            ' Column 2's header becomes the custom project label followed by " ID" when that label
            ' is set.
            gridBR.Columns(2).HeaderText = CStr(Session("gs_Project_CusLabels_0") & " ID")
        End If

        ' Binding here gives gridBR the new, still empty table as its source.
        gridBR.DataSource = f_dtBillingReview
        gridBR.DataBind()
    End Sub

End Class
