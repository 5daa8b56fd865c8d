' Supplies the Invoice Review page with per-user settings, permission rights and custom captions,
' and acts on the invoice grid. fp_GetIRSecurity reads each right from the Invoice Review security
' string into Session or ViewState. fp_ImplementSecurity turns those same keys into the Enabled
' state of the page's action links, so the rights must be loaded before the links are set.
' fp_keepListsAlive rebuilds the filter list boxes from a text box or a posted field, and
' fp_Refresh reloads the grid and resizes its container. fp_Approve and fp_Submit work only on
' checked, non-void grid rows: approval writes to the database directly, while submission hands
' quoted invoice numbers to the submit form through Session.
#Region " Imports "

Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.IO.Path
Imports System.Math
Imports System.Web
Imports System.Web.UI.WebControls
Imports BQTimeLock2017Netx64

#End Region

Partial Public Class InvReview
    Inherits BasePage

    ''' <summary>
    ''' Loads the user's saved sort columns for the employee, project and client lists, keyed by the
    ''' upper-cased user ID, with EmployeeID, ProjectID and ClientID passed as the defaults.
    ''' </summary>
    Private Sub fp_GetOtherSettings()
        Dim lsUser As String = UCase(Session("gs_UserID"))

        Session("IR_EmployeeListSortField") = gf_GetSettings(Session("cnGlobal"), "IR_EMP_SORTFLD", "EmployeeID", True, lsUser, False)
        Session("IR_ProjectListSortField") = gf_GetSettings(Session("cnGlobal"), "IR_PROJ_SORTFLD", "ProjectID", True, lsUser, False)
        Session("IR_ClientListSortField") = gf_GetSettings(Session("cnGlobal"), "IR_CLIENT_SORTFLD", "ClientID", True, lsUser, False)

        ' Only the ENT and PRO flavors, or evaluation mode, read the expand-to-subprojects
        ' setting, with "-1" as its default. Any other flavor stores Boolean False, so code
        ' reading this view-state key may see either a setting value or False.
        If Session("gs_ProdFlavor") = "ENT" OrElse Session("gs_ProdFlavor") = "PRO" OrElse Session("InEvalMode") = True Then
            ' Restrict Expand Parents to apply only if Multi-Level Subs feature is licensed
            ViewState("Include-SubProjects-On-ParentProject") = gf_GetSettings(Session("cnGlobal"), "INCLUDE_SUBPROJS_ON_PARENT_PROJ_SELEC", "-1", True, lsUser, False)
        Else
            ViewState("Include-SubProjects-On-ParentProject") = False
        End If
    End Sub
    ''' <summary>
    ''' Sets each action link's Enabled state from the rights already in Session and ViewState.
    ''' Several links are assigned more than once and the last assignment wins: lnkCalLateFee,
    ''' lnkMarkPrinted and lnkProcessAndPreview are reassigned after the update check, so the values
    ''' from its branches never reach the page.
    ''' </summary>
    Private Sub fp_ImplementSecurity()

        ' Disable control as per permission settings
        If Session("AllowUpdate_IR") = False Then
            lnkUpdateInvNo.Enabled = False
            lnkMarkPrinted.Enabled = False
            lnkProcessAndPreview.Enabled = False
            lnkMemo.Enabled = False
            lnkReverse.Enabled = False
            lnkCalLateFee.Enabled = False
        Else
            lnkUpdateInvNo.Enabled = Session("AllowChangeInvNum_IR")
            lnkMarkPrinted.Enabled = Session("AllowToBill_BR")  ' make process and mark printed button show based on Allow to bill permission
            lnkProcessAndPreview.Enabled = Session("AllowToBill_BR")   ' make process and mark printed button show based on Allow to bill permission
            lnkMemo.Enabled = Session("AllowEditMemo_IR")
            'Bug#18328: Reverse link is not disabled when the privilege is turned off
            If (ViewState("AllowToReverseDraftedInv_IR") = False AndAlso _
                ViewState("AllowToReversePostedInv_IR") = False AndAlso _
                Session("AllowtoReverseInvs_IR") = False) Then
                lnkReverse.Enabled = Session("AllowtoReverseInvs_IR")
            End If
        End If

        lnkPrint.Enabled = Session("AllowtoPrintPrevInvs_IR")
        lnkPDF.Enabled = Session("AllowtoPrintPrevInvs_IR")
        ' Assigned regardless of AllowUpdate_IR, so a user with the late-fee right but no update
        ' right still gets this link enabled.
        lnkCalLateFee.Enabled = Session("AllowCreateLateFeeInvoices_IR")

        ' make process and mark printed button hide based on Allow to bill permission
        If Session("AllowToBill_BR") Then
            lnkMarkPrinted.Enabled = Session("AllowToPostInvoices_IR")
            lnkProcessAndPreview.Enabled = Session("AllowToPostInvoices_IR")
        Else
            lnkMarkPrinted.Enabled = False
            lnkProcessAndPreview.Enabled = False
        End If
        lnkApprove.Enabled = Session("AllowApprove_IR")

        ' Every email target link follows the one email right.
        lnkClient.Enabled = Session("AllowEmailInvoices_IR")
        lnkClientManager.Enabled = Session("AllowEmailInvoices_IR")
        lnkProjectManager.Enabled = Session("AllowEmailInvoices_IR")
        lnkSWPreview.Enabled = Session("AllowEmailInvoices_IR")
        lnkOther.Enabled = Session("AllowEmailInvoices_IR")

    End Sub
    ''' <summary>
    ''' This user's Invoice Review rights, as Billing Review reads its own: without the module the
    ''' request ends with the permission message; each right is one bit of the module's security
    ''' string (all granted while security is off). Known bits: 0 use (mdlGProc.8), 3 print, 5 all
    ''' employees' invoices, 11 all projects (EmployeeControl skipped, as the reminders read it);
    ''' the others follow in the order the page's rights are listed here.
    ''' </summary>
    Private Sub fp_GetIRSecurity(ByVal UID As String)
        ' Either the session-level module flag or bit 0 being off ends the request. Response.End
        ' aborts the thread, so the rights loop below never runs for such a user.
        If Session("MainSecurity_IR") = False OrElse Not gf_GetSingleSecuritySetting(SecurityModuleID.InvoiceReview, 0) Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If
        ' i is the bit position and advances for every entry, including the empty one after
        ' AllowtoReverseInvs, so each name stays on its bit: AllowtoReverseInvs is 10, the blank
        ' is 11 (read separately below), AllowCreateLateFeeInvoices is 12 and
        ' AllowEditNetBillAmountOnLateFee is 16. Removing or reordering an entry shifts every
        ' later bit.
        Dim i As Short = 0
        For Each sRight As String In ("AllowRead|AllowUpdate|AllowToPostInvoices|AllowtoPrintPrevInvs|AllowEmailInvoices|AllowRUDAllEmpData|AllowApprove|AllowEditMemo|AllowChangeInvNum|AllowChangeInvoiceDate|" &
                                      "AllowtoReverseInvs||AllowCreateLateFeeInvoices|AllowEditingofApprovedInvoice|AllowToReverseDraftedInv|AllowToReversePostedInv|AllowEditNetBillAmountOnLateFee").Split("|"c)
            If sRight <> "" Then
                ' StartsWith and EndsWith compare case-sensitively here. AllowToReverseDraftedInv,
                ' AllowToReversePostedInv and AllowEditNetBillAmountOnLateFee therefore go to
                ' ViewState, while AllowtoReverseInvs (lower-case t) and
                ' AllowCreateLateFeeInvoices (ending in Invoices) go to Session.
                ' fp_ImplementSecurity reads each one from that same store.
                If sRight.StartsWith("AllowToReverse") OrElse sRight.EndsWith("LateFee") Then
                    ViewState(sRight & "_IR") = gf_GetSingleSecuritySetting(SecurityModuleID.InvoiceReview, i)
                Else
                    Session(sRight & "_IR") = gf_GetSingleSecuritySetting(SecurityModuleID.InvoiceReview, i)
                End If
            End If
            i += 1
        Next
        ' Employee control is skipped for the BAS and LITE flavors whatever the bit says; for
        ' other flavors, bit 11 decides.
        Session("giIR_SkipEmployeeControl") = Session("gs_ProdFlavor") = "BAS" OrElse Session("gs_ProdFlavor") = "LITE" OrElse gf_GetSingleSecuritySetting(SecurityModuleID.InvoiceReview, 11)
    End Sub
    ''' <summary>
    ''' Fills the five invoice custom captions and the company late-fee caption. The defaults are
    ''' set first, so a missing row, a NULL caption or a failed query still leaves a usable label.
    ''' </summary>
    Private Sub fp_GetIRCustomLabel()
        Dim lrReader As IDataReader = Nothing
        Dim lsSQL As String = String.Empty
        'Set Default Values
        Session("gs_IR_CustLabel_1") = "Custom 1"
        Session("gs_IR_CustLabel_2") = "Custom 2"
        Session("gs_IR_CustLabel_3") = "Custom 3"
        Session("gs_IR_CustLabel_4") = "Custom 4"
        Session("gs_IR_CustLabel_5") = "Custom 5"
        ViewState("Company_CL_LateFee") = "Late Fee"
        lsSQL = "SELECT cFieldName,cFieldCaption,cFieldMask,cFieldType,UIType " & _
                "FROM CustomLabel WHERE cTableName = 'Invoice' OR cTableName = 'Company'"
        Try
            lrReader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))
            Do While lrReader.Read()
                ' Field names are matched upper-cased, and rows from both the Invoice and Company
                ' tables go through the same Select, so when two rows share a field name the one
                ' read last wins.
                Select Case CStr(lrReader("cFieldName")).ToUpper()
                    Case "OTHER1"
                        If (Not IsDBNull(lrReader("cFieldCaption"))) Then
                            Session("gs_IR_CustLabel_1") = lrReader("cFieldCaption")
                        End If
                    Case "OTHER2"
                        If (Not IsDBNull(lrReader("cFieldCaption"))) Then
                            Session("gs_IR_CustLabel_2") = lrReader("cFieldCaption")
                        End If
                    Case "OTHER3"
                        If (Not IsDBNull(lrReader("cFieldCaption"))) Then
                            Session("gs_IR_CustLabel_3") = lrReader("cFieldCaption")
                        End If
                    Case "OTHER4"
                        If (Not IsDBNull(lrReader("cFieldCaption"))) Then
                            Session("gs_IR_CustLabel_4") = lrReader("cFieldCaption")
                        End If
                    Case "OTHER5"
                        If (Not IsDBNull(lrReader("cFieldCaption"))) Then
                            Session("gs_IR_CustLabel_5") = lrReader("cFieldCaption")
                        End If
                    Case "LATE FEE"
                        If (Not IsDBNull(lrReader("cFieldCaption"))) Then
                            ViewState("Company_CL_LateFee") = lrReader("cFieldCaption")
                        End If
                End Select
            Loop

        Catch ex As Exception
            ' Errors are logged and not rethrown, so the page continues with whatever captions
            ' were set before the failure.
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(lrReader)
            lsSQL = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds one filter list box after a postback, chosen by either the list's own name or its
    ''' hidden field's name. Values arrive as one string separated by "||". For most lists only
    ''' pieces containing " |. " become items, and every rebuilt item is selected.
    ''' </summary>
    Private Sub fp_keepListsAlive(ByVal lstName As String)

        Select Case lstName
            Case "lbProject", "hdnSelectedProjects"
                ' When the checkbox is on and the text box holds typed values rather than an
                ' "Items Selected" count, the text box is the source; otherwise the posted field
                ' named lstName is used. Example: "P1" becomes "P1 |. " and is kept, while
                ' "P1||P2" becomes "P1" and "P2 |. ", and only the second piece carries the
                ' marker.
                If chkProj.Checked = True And txtProj.Text.Trim() <> "" And Not InStr(txtProj.Text.Trim(), "Items Selected") > 0 Then

                    getProjectIds = Split(txtProj.Text.Trim() & " |. ", "||")
                    lbProject.Items.Clear()

                    If getProjectIds.Length > 0 Then

                        For indx = 0 To getProjectIds.Length - 1
                            If InStr(getProjectIds(indx), " |. ") > 0 Then
                                lbProject.Items.Add(getProjectIds(indx))
                            End If
                        Next
                        For indx = 0 To lbProject.Items.Count - 1
                            lbProject.Items(indx).Selected = True
                        Next

                    End If

                Else
                    ' With no posted field by that name the list is left as it was; when one is
                    ' posted, the old items are cleared before the new ones are added.
                    If Not Request.Form(lstName) Is Nothing Then
                        getProjectIds = Split(Request.Form(lstName), "||")
                        lbProject.Items.Clear()

                        If getProjectIds.Length > 0 Then

                            For indx = 0 To getProjectIds.Length - 1
                                If InStr(getProjectIds(indx), " |. ") > 0 Then
                                    lbProject.Items.Add(getProjectIds(indx))
                                End If
                            Next
                            For indx = 0 To lbProject.Items.Count - 1
                                lbProject.Items(indx).Selected = True
                            Next

                        End If
                    End If
                End If


            Case "lbPM", "hdnSelectedPM"
                ' Same source choice and " |. " filter as the project list, applied to the
                ' project-manager list.
                If chkPM.Checked = True And txtPM.Text.Trim() <> "" And Not InStr(txtPM.Text.Trim(), "Items Selected") > 0 Then

                    getEmplyeeIds = Split(txtPM.Text.Trim() & " |. ", "||")
                    lbPM.Items.Clear()

                    If getEmplyeeIds.Length > 0 Then

                        For indx = 0 To getEmplyeeIds.Length - 1
                            If InStr(getEmplyeeIds(indx), " |. ") > 0 Then
                                lbPM.Items.Add(getEmplyeeIds(indx))
                            End If
                        Next
                        For indx = 0 To lbPM.Items.Count - 1
                            lbPM.Items(indx).Selected = True
                        Next

                    End If
                Else

                    If Not Request.Form(lstName) Is Nothing Then
                        getEmplyeeIds = Split(Request.Form(lstName), "||")
                        lbPM.Items.Clear()

                        If getEmplyeeIds.Length > 0 Then

                            For indx = 0 To getEmplyeeIds.Length - 1
                                If InStr(getEmplyeeIds(indx), " |. ") > 0 Then
                                    lbPM.Items.Add(getEmplyeeIds(indx))
                                End If
                            Next
                            For indx = 0 To lbPM.Items.Count - 1
                                lbPM.Items(indx).Selected = True
                            Next

                        End If
                    End If
                End If


            Case "lbClient", "hdnSelectedClient"

                ' Same source choice and " |. " filter as the project list, applied to the client
                ' list.
                If chkClient.Checked = True And txtClient.Text.Trim() <> "" And Not InStr(txtClient.Text.Trim(), "Items Selected") > 0 Then

                    getClientIds = Split(txtClient.Text.Trim() & " |. ", "||")
                    lbClient.Items.Clear()

                    If getClientIds.Length > 0 Then

                        For indx = 0 To getClientIds.Length - 1
                            If InStr(getClientIds(indx), " |. ") > 0 Then
                                lbClient.Items.Add(getClientIds(indx))
                            End If
                        Next
                        For indx = 0 To lbClient.Items.Count - 1
                            lbClient.Items(indx).Selected = True
                        Next

                    End If
                Else
                    If Not Request.Form(lstName) Is Nothing Then
                        getClientIds = Split(Request.Form(lstName), "||")
                        lbClient.Items.Clear()

                        If getClientIds.Length > 0 Then

                            For indx = 0 To getClientIds.Length - 1
                                If InStr(getClientIds(indx), " |. ") > 0 Then
                                    lbClient.Items.Add(getClientIds(indx))
                                End If
                            Next
                            For indx = 0 To lbClient.Items.Count - 1
                                lbClient.Items(indx).Selected = True
                            Next

                        End If
                    End If
                End If

            ' Invoice numbers have no text-box source and no marker filter: every "||"-separated
            ' piece of the posted value becomes a selected item, empty pieces included.
            Case "lbInvNo", "hdnSelectedInvoices"
                If Not Request.Form(lstName) Is Nothing Then
                    getInvNums = Split(Request.Form(lstName), "||")
                    lbInvNo.Items.Clear()

                    If getInvNums.Length > 0 Then

                        For indx = 0 To getInvNums.Length - 1
                            lbInvNo.Items.Add(getInvNums(indx))
                        Next
                        For indx = 0 To lbInvNo.Items.Count - 1
                            lbInvNo.Items(indx).Selected = True
                        Next

                    End If
                End If

            ' Project-group and client-group lists come only from the posted field, with the same
            ' " |. " filter as the project list.
            Case "lbPG", "hdnSelectedPG"
                If Not Request.Form(lstName) Is Nothing Then
                    getPGIds = Split(Request.Form(lstName), "||")
                    lbPG.Items.Clear()

                    If getPGIds.Length > 0 Then

                        For indx = 0 To getPGIds.Length - 1
                            If InStr(getPGIds(indx), " |. ") > 0 Then
                                lbPG.Items.Add(getPGIds(indx))
                            End If
                        Next
                        For indx = 0 To lbPG.Items.Count - 1
                            lbPG.Items(indx).Selected = True
                        Next

                    End If
                End If

            Case "lbCG", "hdnSelectedCG"
                If Not Request.Form(lstName) Is Nothing Then
                    getCGIds = Split(Request.Form(lstName), "||")
                    lbCG.Items.Clear()

                    If getCGIds.Length > 0 Then

                        For indx = 0 To getCGIds.Length - 1
                            If InStr(getCGIds(indx), " |. ") > 0 Then
                                lbCG.Items.Add(getCGIds(indx))
                            End If
                        Next
                        For indx = 0 To lbCG.Items.Count - 1
                            lbCG.Items(indx).Selected = True
                        Next

                    End If
                End If


        End Select

    End Sub

    ''' <summary>
    ''' Reloads the invoices, then grows the grid container by 3 pixels per grid row, capped at 1000
    ''' pixels.
    ''' </summary>
    Private Sub fp_Refresh()
        fp_RetrieveInvoices(False)
        Try
            Dim lsHeight As String
            Dim lsheightToSet As String = ""

            lsHeight = Divgrid.Style("height")

            ' A missing or zero height is treated as 1000px. Example: no height and 20 rows gives
            ' 1000 + 60 = 1060, capped to 1000; a 600px height with 50 rows gives 750px.
            If lsHeight = "" OrElse lsHeight = "0" Then
                lsHeight = "1000px"
            End If
            ' Invoice review page UI for PRO/ENT: resolving footer overlap issues after shortcut bar
            lsHeight = lsHeight.Replace("px", "")
            ' Only a "px" suffix is removed, so a height in another unit fails CInt. The Catch
            ' logs it, and the two calls below are skipped for this refresh.
            lsheightToSet = CInt(lsHeight) + (gridIR.Items.Count * 3)

            If lsheightToSet > 1000 Then
                lsheightToSet = "1000"
            End If

            Divgrid.Style.Add("height", lsheightToSet & "px")

            Call fp_resetMultipleInvEmail()
            Call fp_SaveDisplaySettings()

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Approves each checked, non-void grid row. It looks up the row's data in the Session copy of
    ''' the invoice table by the Row value in cell 27. It then marks the invoice's transactions that
    ''' have no PayID as approved, logs the event and writes a workflow entry. Workflow rows with
    ''' action 1 and entry type 9 are loaded once and filtered per invoice to decide whether
    ''' approval notifications go out.
    ''' </summary>
    Private Sub fp_Approve()
        Try
            Dim lsSQL As String
            Dim lsTempDataTable As DataTable
            ' Only an empty grid is rejected here; when rows exist but none are checked, the loop
            ' changes nothing and the success message script is still registered.
            If gridIR.Items.Count = 0 Then
                Alert.Show("Please select at least one row.", "", False, "", Page.Title)
                Exit Sub
            End If


            Dim arrDtIR() As DataRow
            dtIR = Session("dtIR")

            lsTempDataTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), "SELECT ActionBy,LinkedRecordID FROM WorkFlow WHERE WorkFlowAction=1 AND EntryType=9", True)
            Dim lsNotifiedUsr As String = ""
            Dim lsUsrList() As String = Nothing
            Dim lsNotificationType As String = ""

            For indx As Int16 = 0 To gridIR.Items.Count - 1
                If CType(gridIR.Items(indx).Cells(1).FindControl("chkSelected"), System.Web.UI.WebControls.CheckBox).Checked Then
                    If CType(gridIR.Items(indx).Cells(22).FindControl("chkIsVoid"), System.Web.UI.WebControls.CheckBox).Checked Then
                        Continue For
                    End If
                    arrDtIR = dtIR.Select("Row=" & gridIR.Items(indx).Cells(27).Text)
                    If arrDtIR IsNot Nothing AndAlso arrDtIR.Length > 0 AndAlso lsTempDataTable IsNot Nothing AndAlso lsTempDataTable.Rows.Count > 0 Then
                        Dim lsFilter As New DataView(lsTempDataTable)
                        lsFilter.RowFilter = "LinkedRecordID='" & arrDtIR(0)("inv#").ToString.Trim & "'"
                        ' The notification type is reset for each row that finds its data-table
                        ' entry, so the single notification sent after the loop carries the type
                        ' left by the last such row.
                        If lsFilter IsNot Nothing AndAlso lsFilter.Count > 0 AndAlso gf_BuildListOfUsersForEmailAndNotification(lsUsrList, lsFilter.Item(0)("ActionBy").ToString.Trim) Then
                            lsNotificationType = "APPROVE INVOICE"
                        Else
                            lsNotificationType = ""
                        End If
                    End If
                    ' Empty grid cells render as "&nbsp;", which is stripped. Single quotes are
                    ' doubled because the values are placed inside SQL string literals.
                    lsSQL = "UPDATE TransactionTable SET ApprovalStatus=2,SubmittedBy='" _
                            & gridIR.Items(indx).Cells(23).Text.Replace("&nbsp;", "").Replace("'", "''") & "', ApprovedBy='" & Session("gs_UserID").ToString.Trim.Replace("'", "''") _
                            & "' WHERE TransactionInvNum= '" & CType(gridIR.Items(indx).FindControl("txtInvoiceNo"), TextBox).Text.Replace("'", "''") _
                            & "' AND (PayID IS NULL);"

                    gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))
                    'Comm#1231: Specify a user responsible for approval at each entity.
                    WriteToEventLogFile(Session("gs_UserID").ToString, "Invoice Review", "Modify", CType(gridIR.Items(indx).FindControl("txtInvoiceNo"), TextBox).Text.Trim)
                    ' The workflow entry takes the invoice number and employee ID from the matched
                    ' data-table row, with entry type 9 and action 2, the same entry type filtered
                    ' for action 1 above.
                    gf_WriteToWorkFlow(arrDtIR(0)("Inv#"), 9, 2, Session("gs_UserID"), arrDtIR(0)("Emp ID") & "", "", "Billing and Payroll", Nothing, Nothing, "", -1)
                End If
            Next
            ' One notification is sent for the whole batch, and only when the user list built
            ' during the loop is non-empty.
            If Not lsUsrList Is Nothing AndAlso lsUsrList.Length > 0 Then
                gf_SendNotification(Page, lsUsrList, Session("gs_UserID"), lsNotificationType, CType(Session("cnGlobal"), OleDbConnection), "", Nothing)
            End If
            Page.ClientScript.RegisterClientScriptBlock(GetType(InvReview), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('Invoice Review','Invoices approved successfully.'); </script>")

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Alert.Show("An error occurred while approving the invoices.", "", False, "", Page.Title)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the checked, non-void invoice numbers as quoted SQL literals and passes them to the
    ''' submit form through Session, with SubmitFromIR marking where they came from. Example: five
    ''' rows with two checked, one of them void, give a five-slot array trimmed to one entry, so
    ''' invoice INV'7 is stored as 'INV''7'.
    ''' </summary>
    Private Sub fp_Submit()

        Try
            Dim lsInvoiceNos() As String

            If gridIR.Items.Count = 0 Then
                Alert.Show("Please select at least one row.", "", False, "", Page.Title)
                Exit Sub
            End If

            ' The previous selection is cleared first, so a stale list cannot reach the submit
            ' form if this run exits early.
            Session("IRInvoiceNos") = Nothing
            Session.Add("SubmitFromIR", True) '//if submit from invoice review

            Dim i As Integer = 0

            ReDim lsInvoiceNos(gridIR.Items.Count - 1)

            For indx As Integer = 0 To gridIR.Items.Count - 1
                If CType(gridIR.Items(indx).Cells(27).FindControl("chkSelected"), System.Web.UI.WebControls.CheckBox).Checked Then
                    If CType(gridIR.Items(indx).Cells(22).FindControl("chkIsVoid"), System.Web.UI.WebControls.CheckBox).Checked Then
                        Continue For
                    End If
                    lsInvoiceNos(i) = "'" & CType(gridIR.Items(indx).FindControl("txtInvoiceNo"), TextBox).Text.Trim().Replace("'", "''") & "'"
                    i += 1
                End If
            Next
            ' When nothing qualifies, i is 0 and ReDim Preserve to -1 yields an empty array, which
            ' the length check below catches.
            ReDim Preserve lsInvoiceNos(i - 1)

            If lsInvoiceNos.Length < 1 Then
                Alert.Show("Please select at least one row.", "", False, "", Page.Title)
                Exit Sub
            End If

            Session.Add("IRInvoiceNos", lsInvoiceNos)

            If Session("IRInvoiceNos") Is Nothing Then
                Alert.Show("Please select at least one row.", "", False, "", Page.Title)
                Exit Sub
            Else
                ' Response.Redirect ends the request with a ThreadAbortException. The Catch for it
                ' does not stop it, because that exception is rethrown at the end of the handler.
                Response.Redirect("..\TimeExpense\SubmitForm.aspx?pIR=InvoiceReview")
            End If

        Catch tae As System.Threading.ThreadAbortException

        Catch ex As Exception
            ' Only this handler removes SubmitFromIR; the redirect path and the early exits leave
            ' it set.
            Session.Remove("SubmitFromIR")
            gp_LogExceptionHandler(ex, False, "")
            Alert.Show("An error occurred while submitting the invoices.", "", False, "", Page.Title)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the default report files for manual and joint invoices into ViewState. Under On Error
    ''' Resume Next, a failing read leaves lsMan_Joint_Defaults unchanged, so the key stored next
    ''' gets the previous value: empty for the manual default, or the manual path for the joint one.
    ''' </summary>
    Sub gp_GetDefaultInvoiceNames()

        Dim lsMan_Joint_Defaults As String = ""
        On Error Resume Next

        lsMan_Joint_Defaults = gf_GetSettings(Session("cnGlobal"), "REPORTS_MANUALINV", "Manual Invoices\Manual Invoice.rpc", False, "", False)

        ViewState("gs_ManualInvDef") = lsMan_Joint_Defaults

        lsMan_Joint_Defaults = gf_GetSettings(Session("cnGlobal"), "REPORTS_JOINTINV", "Joint Invoices\Joint Invoice.rpc", False, "", False)

        ViewState("gs_JointInvDef") = lsMan_Joint_Defaults

    End Sub

End Class
