Imports System.Data.OleDb
Imports WELLEZA.BQGlobalVariables
Imports System.Globalization
Imports System.Web.UI.WebControls
Partial Public Class frmVendorBills
    Inherits BasePage
#Region "Page Controls"

#End Region

    ''' <summary>
    ''' Runs on every request: the session and permission checks come first, then either the
    ''' first-load setup or the postback delete requests, then the print and filter handling shared
    ''' by both. Several branches leave with Exit Sub, so any step placed after one of them is
    ''' skipped whenever that branch is taken.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim dtDueDate As Date
        ' A session whose stored ID no longer matches the current SessionID gets the expiry
        ' message, and Response.End stops the rest of the page from running.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If

        ' A missing or False value for the vendor bill permission ends the response here, before
        ' any control is filled.
        If Session("MainSecurity_VendorBill") = False Then
            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If
        gp_AddGlobalClientVar(Me.Page)

        If Not Page.IsPostBack Then
            ' The setting is read per user (upper-cased user ID) with "-1" as its default. It is
            ' kept both in a hidden field for client script and in Session for later requests.
            hdnAcctDisplayType.Value = gf_GetSettings(CType(Context.Session("cnGlobal"), OleDbConnection), "DISPLAY_ACCOUNTBYNAME", "-1", True, Context.Session("gs_UserID").ToUpper, False)
            Session("AcctDisplayType") = hdnAcctDisplayType.Value
            hdnProdFlavor.Value = Session("gs_ProdFlavor")
            ' Lowering the pattern also turns month "M" into "m". For example, "M/d/yyyy" becomes
            ' "m/d/yyyy" here and then "m/d/yy" on the next line.
            currentDateString.Value = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
            currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")
            txtDate.Text = Today.ToShortDateString
            ' The due date defaults to 30 days after the bill date set just above.
            dtDueDate = DateAdd(DateInterval.Day, 30, Today)
            txtDueDate.Text = dtDueDate.ToShortDateString
            lblTotalVBAmount.Visible = False
            gp_FillNumofGridRowsDropdown(ddRows)
            gp_FillNumofGridRowsDropdown(ddRowsTE)
            gp_FillClassList(ddClassList, False)

            ' The setting's default "0" converts to False, so duplicate bill numbers are off
            ' unless the setting says otherwise. Keeping the value in ViewState lets postbacks
            ' read it without querying again.
            ViewState("fb_AllowDuplicateVBNum") = CBool(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "VB_ALLOW_DUPLICATE_VB_NUMBER", "0", False, "", False))

            ' This sets the giVB_* Session flags that are read later in this method and on
            ' postbacks, so it must run before the print links are enabled below.
            fp_getUserSecurity_VB(Session("gs_UserID"))
            fp_GetTimeCardUserSecurity(Session("gs_UserID"))
            fp_GetExpenseLogUserSecurity(Session("gs_UserID"))
            fp_GetVBSettings()
            fp_FillList()

            gp_FillTermsCombo(ddVBTerm, True, True)

            gp_fillAccountsCombo(ddAcctPayable, 0, "", False, False)
            fp_FillActExpItems()
            fp_ClickNew()
            fp_APTransactionDetails(True, "")
            fp_fillBankAccount("", -1, False, 1)
            fp_fillGridVendorBillItems(String.Empty, 0)
            fp_SetCustomLabels()
            FP_VBillIcon_OnClickedFromOthers() 'Added for We need View Previous Entry functionality in vendor bills and other modules when someone click on bill icon from other module
            fp_SetControlAttributes()
            gp_MessageAlert(7, Me.Page, False) 'gs_AlertForTheRecordsSelectedForImport
            ' This depends on ddRows having been filled earlier, because its selected value gives
            ' the page size.
            fp_fillGridPreviousVendorBill(gridPreviousVBs.CurrentPageIndex, "", CInt(ddRows.SelectedItem.Value))
            ViewState("CheckPreviousTab_IsClickedFirstTime") = 0
            ' CBool throws on a value that is not a Boolean or a number, and this first-load block
            ' has no handler around it.
            If Request.QueryString("FromGlobalSearch") IsNot Nothing Then
                If CBool(Request.QueryString("FromGlobalSearch")) = True Then
                    fp_ShowHideControlsForPreviousVBs()
                End If
            End If

            fp_SetGraceDays()
            fp_SortSessionInitialize()
            'called from My Portal for Global Search
            If Request.QueryString("operation") IsNot Nothing Then
                ' The comparison ignores case, so "selectentry" also matches. The early exit skips
                ' the PayVB handling, the print flags and the attachment handling below.
                If (Request.QueryString("operation").ToString().ToUpper() = "SELECTENTRY") Then
                    fp_GetDetailsSelectedVB(Request.QueryString("VBnumber"))
                    Exit Sub
                End If
            End If
            'Load Data from PayVB Screen.

            If (Request.QueryString("FromPayVB") = "true" Or Request.QueryString("pRegister") = "true" Or Request.QueryString("FromReminders") = "true") Then
                Dim stVBID As String = ""
                If Request.QueryString("billID") IsNot Nothing Then 'For Payment Register, BillID Will coming from Payment Register Screen
                    stVBID = Request.QueryString("billID")
                End If
                ' When both IDs are present, the pVendorBillID value overrides billID.
                If Request.QueryString("pRegister") = "true" AndAlso Request.QueryString("pVendorBillID") IsNot Nothing Then 'From Vendor Bills Screen
                    stVBID = Request.QueryString("pVendorBillID")
                End If
                ' The edit mode is loaded first, then the account grid for the same ID, then the
                ' margin script. The exit afterwards skips the rest of Page_Load, including the
                ' print link flags.
                CloneEditModeFromPayVB(stVBID)
                fp_fillAccountsGrid(stVBID)
                Page.ClientScript.RegisterStartupScript(
                        GetType(frmVendorBills),
                        "Alert Message",
                        "<script language=Javascript> fp_AddLeftMarginToMainDiv(); </script>")
                Exit Sub
            End If
        Else
            ' The form value is first compared to Nothing, which in Visual Basic is also true for
            ' an empty string. Only a non-empty value equal to "1" triggers the delete.
            If Request.Form("hdnDeleteVB") = Nothing = False AndAlso Request.Form("hdnDeleteVB") = "1" Then
                lnkDelete_Click(Nothing, Nothing)
            End If
            ' The memorized flag calls the same delete handler as the flag above. Both are
            ' checked, so the handler can run twice in one postback.
            If Request.Form("hdnDeleteVBMemorized") = Nothing = False AndAlso Request.Form("hdnDeleteVBMemorized") = "1" Then
                lnkDelete_Click(Nothing, Nothing)
            End If
        End If
        ' Returning false from the click handler stops the browser from toggling the checkbox, so
        ' it only shows a value set by the server.
        chkdServiceOrExp.Attributes.Add("onclick", "javascript:return false;")

        'change done for Allow Print Security
        lnkPrint.Enabled = Session("giVB_AllowPrint")
        ' These links are refreshed on every request that gets this far, from the flag set by the
        ' security read on first load.
        lnkPrintVendorBills.Enabled = Session("giVB_AllowPrint") 'FiltersForPreviousVendorBills Tab (Print AP Transactions)
        lnkPrintUnPaidVendorBills.Enabled = Session("giVB_AllowPrint") 'FiltersForPreviousVendorBills Tab ( Print UnPaid Vendor Bills)
        lnkPrintVendorBalDetail.Enabled = Session("giVB_AllowPrint") 'FiltersForPreviousVendorBills Tab (Print AP Transactions)
        lnkPrintVendorBalSummary.Enabled = Session("giVB_AllowPrint") 'FiltersForPreviousVendorBills Tab (Print AP Transactions)

        Try
            ' The flag is consumed once and reset, so the filter refresh runs only on the first
            ' request after returning from the filter page.
            If Session("FromFilterPage") = True Then
                chkFilters_CheckedChanged(Nothing, Nothing)
                Session("FromFilterPage") = False
                ' The stored control ID is placed into a script that focuses that element, and the
                ' value is cleared so the focus happens only once.
                If Session("Control_ID") <> "" Then
                    Page.ClientScript.RegisterStartupScript(
                        GetType(frmVendorBills),
                        "Alert Message",
                        "<script language=Javascript>try{document.getElementById('" & Session("Control_ID") & "').focus();}catch(e){}</script>")
                    Session("Control_ID") = ""
                End If
            End If
        Catch ex As Exception
            ' Exceptions are logged and not rethrown, so a failed filter refresh still lets the
            ' page render.
            gp_LogExceptionHandler(ex, False, "")
        End Try
        ' When a current bill ID is set, the page switches to previous mode and returns early. The
        ' attachment cleanup below therefore does not run on that request.
        If (Session("CurrentVbID") <> "") Then
            fp_SetPreviousMode()
            Exit Sub
        End If
        'Done for Attached files if Deleted once that file path has to be deleted from Server
        If (Request.Form("hid_f") = Nothing = False) Then
            If (Request.Form("hid_f") = "1") Then


                ' The bill number saved in ViewState tells which attachments to delete. It is
                ' cleared afterwards so the same deletion is not repeated on a later postback.
                gp_DeleteAttachedFiles(ViewState("VBNumberDeletd"), "Vendor Bills", FileAttachmentEntryType.VendorBill)
                ViewState("VBNumberDeletd") = ""
                Exit Sub
            End If


        End If


    End Sub

    ''' <summary>
    ''' Only the rows on the grid's current page are searched, by matching each bill link's text.
    ''' With no match nothing happens; with several matches the selection handler runs for each one,
    ''' and the last match stays selected.
    ''' </summary>
    Private Sub fp_GetDetailsSelectedVB(ByVal VBNumber As String)
        Dim obj
        For Each obj In gridPreviousVBs.Items
            If CType(obj.FindControl("LnkBillNumber"), LinkButton).Text = VBNumber Then
                gridPreviousVBs.SelectedIndex = obj.ItemIndex
                gridPreviousVBs_SelectedIndexChanged(Nothing, Nothing)
            End If
        Next
    End Sub

    Private Sub fp_SetGraceDays()
        Try
            ' Index 0 falls back to 30 grace days; any other term looks up its own grace days. A
            ' lookup error is logged and leaves the previous ViewState value.
            If ddVBTerm.SelectedIndex = 0 Then
                ViewState("Previous_GraceDays") = 30
            Else
                ViewState("Previous_GraceDays") = gf_GetGraceDays(ddVBTerm.SelectedValue)
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    Private Sub fp_SortSessionInitialize()
        ' This resets the previous-bills sort to no field and ascending order on each first load.
        Session("SortPreVBField") = ""
        Session("SortPreVBOrder") = "ASC"
    End Sub

    ''' <summary>
    ''' Setting Attributes To the WebControls in Page_Load
    ''' </summary>
    Private Sub fp_SetControlAttributes()

    End Sub

    'This Function is to set custom labels
    Public Sub fp_SetCustomLabels()

        ' The setting is read only once per session; later loads reuse the cached Boolean.
        If Session("TURN_OFF_AUTOCOMPLETE") Is Nothing Then
            Session("TURN_OFF_AUTOCOMPLETE") = CBool(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "TURN_OFF_AUTOCOMPLETE", "0", True,
                                                              Session("gs_UserID").ToUpper, False))
        End If

        ' A custom label that is empty or missing falls back to the default text. A label of
        ' "Supplier", for example, gives "Supplier ID:".
        lblVendorID.Text = IIf(Session("VNDRCustonLabel") = "", "Vendor ID:", Session("VNDRCustonLabel") & " ID:")
        Lblproject.Text = IIf(Session("gs_Project_CusLabels_0") = "", "Project ID:", Session("gs_Project_CusLabels_0") & " ID:")
        ' Columns are located by gp_GetCellIndex rather than by fixed position, and the grid is
        ' rebound afterwards so the new header text appears.
        gridVendorBillsItems.Columns(mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "ProjectID")).HeaderText = IIf(Session("gs_Project_CusLabels_0") = "", "Project ID", Session("gs_Project_CusLabels_0") & " ID")
        gridVendorBillsItems.Columns(mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "ProjectName")).HeaderText = IIf(Session("gs_Project_CusLabels_0") = "", "Project Name", Session("gs_Project_CusLabels_0") & " Name")
        gridVendorBillsItems.DataBind()

        gridPreviousVBs.Columns(mdlWebUI.gp_GetCellIndex(gridPreviousVBs, "VendorID")).HeaderText = IIf(Session("VNDRCustonLabel") = "", "Vendor ID", Session("VNDRCustonLabel") & " ID")
        gridPreviousVBs.Columns(mdlWebUI.gp_GetCellIndex(gridPreviousVBs, "")).HeaderText = IIf(Session("VNDRCustonLabel") = "", "Vendor Name", Session("VNDRCustonLabel") & " Name")
        gridPreviousVBs.DataBind()

        ' These labels are joined with no fallback, so an empty custom label gives "Filters () /".
        FilterAct.Text = "Filters (" & Session("Activity_CustomLabel") & ") /"
        FilterExp.Text = " (" & Session("EC_CustomLabel") & ")"

        lnkDelete.ToolTip = "Delete " & Session("VNDRCustonLabel") & " Bill"

        lblTitle.Text = Session("PurchaseOrder_CustomLabel") & " Without Bill"
        Label3.Text = "Unbilled " & Session("TECustomLabel") & " and " & Session("ELCustomLabel")
        Me.Page.Title = Session("VNDRCustonLabel") & " Bill"

    End Sub
    ''' <summary>
    ''' A bill ID passed in the query string from another screen opens the page in previous mode on
    ''' first load.
    ''' </summary>
    Private Sub FP_VBillIcon_OnClickedFromOthers()
        If Not IsNothing(Request.QueryString("VendorBillIDFrmOtherScreen")) Then
            fp_SetPreviousMode()
        End If

    End Sub


    ''' <summary>
    ''' Get user security for Vendor Bills.
    ''' </summary>
    ''' <param name="UID"></param>
    ''' <returns>True/False.</returns>
    ''' <remarks></remarks>
    Private Function fp_getUserSecurity_VB(ByVal UID As String) As Boolean

        ' The result is stored in Session flags that all start as True and are turned off only
        ' when security is on and the user is not SUPERVISOR. The parsed string holds one digit
        ' per column, and "0" denies that column.
        Dim sSecurityString As String
        Dim j As Int16
        Dim anSecurityFlags(12) As Byte
        Dim iSecColNumber As Int16

        Session("giVB_AllowRead") = True
        Session("giVB_AllowUpdate") = True
        Session("giVB_AllowAddNew") = True
        Session("giVB_AllowDelete") = True
        Session("giVB_AllowPrint") = True
        Session("giVB_AllowImport") = True
        Session("giVB_AllowSubmit") = True
        Session("giVB_AllowApprove") = True
        Session("giVB_AllowEditApproved") = True
        Session("giVB_AllowDelete") = True
        Session("giVB_AllowPrint") = True
        Session("giVB_SkipEmployeeControl") = True
        Session("giVB_AllowPConEC") = True 'Make PC properties & ECODEs Visible in PC Screen

        Try

            'Set all flags to 1
            For j = 0 To 12
                ' Assigning the string "1" to a Byte converts it to the number 1. The 13 slots, 0
                ' to 12, therefore grant everything by default.
                anSecurityFlags(j) = "1"
            Next

            If Session("gb_SecurityOn") = True And Not (Session("gs_UserID").ToString.ToUpper = "SUPERVISOR") Then
                '*** Read in the security string for this user ***
                sSecurityString = gf_GetSecuritySettings(46,
                                                         UID, CType(Session("cnGlobal"), OleDbConnection), True, False)
                ' Replace does not overlap matches, so a run of bars needs more than one pass. For
                ' example, "||||" becomes "|1||1|" after the first pass and "|1|1|1|" after the
                ' second.
                sSecurityString = sSecurityString.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

                'Convert Old SS string to Column seperated string
                If Left(sSecurityString, 1) = "|" Then
                    ' This drops the first and last characters. For example, "|0|1|1|" becomes
                    ' "0|1|1".
                    sSecurityString = Mid(sSecurityString, 2, sSecurityString.Length - 2)
                End If

                '*** read in the flags column by column ***
                For j = 0 To Len(Trim(sSecurityString)) - 1 Step 2

                    Try
                        ' Each column is first reset to "1". If the read below fails, because the
                        ' index is past slot 12 or the character is not a digit, the empty Catch
                        ' keeps that grant. For example, "0|1|1" reads characters 0, 2 and 4 into
                        ' slots 0, 1 and 2.
                        anSecurityFlags(iSecColNumber) = "1"
                    Catch
                    End Try
                    Try
                        anSecurityFlags(iSecColNumber) = sSecurityString.Substring(j, 1)
                    Catch
                    End Try
                    iSecColNumber = iSecColNumber + 1
                Next

                If anSecurityFlags(0) = 0 Then
                    Session("giVB_AllowRead") = False
                End If

                ' A denied read permission ends the response immediately, so none of the later
                ' flags are applied for that user.
                If Session("giVB_AllowRead") = False Then
                    MaintainScrollPositionOnPostBack = False
                    Response.Write(gs_SecurityPermissionMessage)
                    Response.End()
                End If

                If anSecurityFlags(1) = 0 Then
                    Session("giVB_AllowUpdate") = False
                End If

                If anSecurityFlags(2) = 0 Then
                    Session("giVB_AllowAddNew") = False
                End If

                If anSecurityFlags(3) = 0 Then
                    Session("giVB_AllowDelete") = False
                End If

                If anSecurityFlags(4) = 0 Then
                    Session("giVB_AllowPrint") = False
                End If

                ' Slot 7 also sets whether lnkTD is enabled. This happens only when security is
                ' on; otherwise lnkTD keeps its markup state.
                If anSecurityFlags(7) = 0 Then
                    Session("giVB_AllowImport") = False
                    lnkTD.Enabled = False
                Else
                    lnkTD.Enabled = True
                End If

                If anSecurityFlags(8) = 0 Then
                    Session("giVB_AllowSubmit") = False
                End If

                If anSecurityFlags(9) = 0 Then
                    Session("giVB_AllowApprove") = False
                End If

                If anSecurityFlags(10) = 0 Then
                    Session("giVB_AllowEditApproved") = False
                End If

                If anSecurityFlags(11) = 0 Then
                    Session("giVB_AllowPConEC") = False
                End If
                'If ecodes not checked then skip employee control checkbox is ovverriden.
                If Session("gs_ProdFlavor") = "BAS" OrElse Session("gs_ProdFlavor") = "LITE" Then
                    Session("giVB_SkipEmployeeControl") = True
                Else
                    Session("giVB_SkipEmployeeControl") = If(anSecurityFlags(5) = 0, False, True)
                End If

            End If

            ' This runs for every user, whether or not security is on, and stores the class read
            ' permission in Session.
            Session("AllowRead_Class") = gf_GetSingleSecuritySetting(SecurityModuleID.Classes, 0)            'For vendor bill class change in Classlist drop down

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            ' A parsing or lookup error is logged. The Session flags keep whatever values had been
            ' set before the failure.
            Return False
        End Try
    End Function

End Class
