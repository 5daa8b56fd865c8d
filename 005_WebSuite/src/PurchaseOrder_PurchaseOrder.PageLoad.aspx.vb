Imports System
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.HttpContext
Imports System.Globalization
Imports System.Reflection

Partial Public Class PurchaseOrder_PurchaseOrder
    Inherits BasePage

#Region "Page Load"
    ''' <summary>
    ''' Runs on every request in a fixed order: session and permission checks, first-load setup or
    ''' post-back email logging, then steps that run on every request. Those later steps are PO
    ''' cloning or reloading, the filter return, attachment deletion and the PO selected through
    ''' HiddenFieldPOID. Several Exit Sub points skip everything after them.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session whose stored ID no longer matches the current SessionID gets the expiry text,
        ' and Response.End stops the request here.
        If (Session("ID") <> Session.SessionID) Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If

        ' In this late-bound comparison an unset flag compares as False, so a missing permission
        ' blocks the page just like an explicit False.
        If Session("MainSecurity_PurchaseOrder") = False Then
            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        ' This is reset on every request, before any branch runs.
        Session("SetShipToAddrs_AjxAttribs") = False

        gp_AddGlobalClientVar(Me.Page)


        If Not IsPostBack Then

            gp_FillNumofGridRowsDropdown(ddRows)

            ' Lowercasing and then shortening the year gives, for example, "M/d/yyyy" to
            ' "m/d/yyyy" to "m/d/yy".
            currentDateString.Value = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
            currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")

            ' The setting is read once per session; later first loads reuse the cached value.
            If Session("TURN_OFF_AUTOCOMPLETE") Is Nothing Then
                Session("TURN_OFF_AUTOCOMPLETE") = CBool(gf_GetSettings(Session("cnGlobal"), "TURN_OFF_AUTOCOMPLETE", "0", True, Session("gs_UserID").ToUpper(), False))
            End If
            ' In VB an empty string equals Nothing, so POID is cleared only when FromSubmit is
            ' missing or empty; any non-empty value keeps the current POID.
            If (Request.Params("FromSubmit") = Nothing) AndAlso (Request.Params("FromSubmit")) <> "true" Then
                Session("POID") = Nothing
            End If

            Page.Title = CStr(Session("PurchaseOrder_CustomLabel") & "")
            ' Returning false from the click handler stops the browser from toggling the box, so
            ' users cannot change it.
            chkdServiceOrExp.Attributes.Add("onclick", "javascript:return false;")

            'Get security information for this session
            fp_getUserSecurity_PurchaseOrder(Session("gs_UserID"))

            fp_GetPOSettings()
            ' The setting defaults to "0", which CBool turns into False when no value is stored.
            Me.ViewState("fb_AllowDuplicatePONo") = CBool(gf_GetSettings(Session("cnGlobal"), "PO_ALLOW_DUPLICATE_PO_NUMBER", "0", False, "", False))
            'Display the Status Message in the MessageBar
            gp_MessageAlert(8, Me.Page, False)

            'Fill the Comboboxes on the screen
            fp_fillCombos()

            'Set table attributes dataset
            fp_attribs()

            gp_FillTermsCombo(cmbPaymentTerm, True, True)

            fp_FillActExpItems()

            'Fill the ajax controls on the screen
            fp_FillAjaxControls()

            'Fill the POListAjx control. 
            'in case of user selects PO no, from list
            fp_FillPOAjaxDD()
            fp_FillProjectsForPoDetails("")

            '*** Set Attributes for the ajaxed text boxes.

            fp_SetAjaxAttributes()

            ' Every first load starts in new mode sorted by LineNumber; the checks below may then
            ' switch it to an existing PO.
            Session("sortfield_PODetail") = "LineNumber"
            fp_toggle = True
            Session("OprsnMode") = "new"
            fp_NewMode()
            TxtAjxVendor.Focus()
            fp_SetCustomLabels()
            ' An empty query value also equals Nothing here, so only a non-empty
            ' PONumberFrmVendorHistory marks a PO to clone.
            If Not Request.QueryString("PONumberFrmVendorHistory") = Nothing Then
                Session("NewPOCloneID") = Request.QueryString("PONumberFrmVendorHistory")
                Me.ViewState("guidPOID") = Request.QueryString("POID")

                Session("POID") = Request.QueryString("POID")
            End If
            ' These session values are consumed once and cleared. When several are set, the last
            ' assignment wins, so PrevPONO_AfterRecieveItems overrides the earlier sources.
            If Not Session("FrmSubmitShowtheSubmitedOne") = Nothing Then
                Session("NewPOCloneID") = Session("FrmSubmitShowtheSubmitedOne")
                Session("FrmSubmitShowtheSubmitedOne") = Nothing
            End If
            If Not Session("PrevPONO_AfterRecieveItems") = Nothing Then
                Session("NewPOCloneID") = Session("PrevPONO_AfterRecieveItems")
                Session("PrevPONO_AfterRecieveItems") = Nothing
            End If

            fp_GetLinkFilesCount()

            ' Both redirect sources need non-empty PONumber and POID. The text boxes and
            ' Session("POID") are filled first, then the view and text-changed handlers are called
            ' directly with Nothing arguments. Only the VENDORBILL branch trims POID.
            If Not Request.QueryString("RedirectedFrom") Is Nothing Then
                If Request.QueryString("RedirectedFrom").ToUpper = "VENDORBILL" Then
                    If Not Request.QueryString("PONumber") Is Nothing _
                            AndAlso Request.QueryString("PONumber") <> String.Empty _
                            AndAlso Not Request.QueryString("POID") Is Nothing _
                            AndAlso Request.QueryString("POID") <> String.Empty Then
                        TxtPONOAjx.Text = Request.QueryString("PONumber")
                        TxtBxAjxListPON.Text = Request.QueryString("PONumber")
                        Session("POID") = Request.QueryString("POID").Trim
                        Call lnkBtnView_Click(Nothing, Nothing)
                        Call TxtBxAjxPON_TextChanged(Nothing, Nothing)
                    End If
                ElseIf Request.QueryString("RedirectedFrom").ToUpper = "PURCHASEORDER" Then
                    If Not Request.QueryString("POID") Is Nothing _
                            AndAlso Request.QueryString("POID") <> String.Empty _
                            AndAlso Not Request.QueryString("PONumber") Is Nothing _
                            AndAlso Request.QueryString("PONumber") <> String.Empty Then
                        Session("POID") = Request.QueryString("POID")
                        TxtPONOAjx.Text = Request.QueryString("PONumber")
                        TxtBxAjxListPON.Text = Request.QueryString("PONumber")

                        Call lnkBtnView_Click(Nothing, Nothing)
                        Call TxtBxAjxPON_TextChanged(Nothing, Nothing)
                    End If
                End If
            End If


            'called from Reminders page
            If Not Request.QueryString("FromReminders") Is Nothing Then
                ' The match is case-sensitive, so only the exact text "true" loads the PO;
                ' GetPONumber yields "" when POID is not a valid GUID.
                If Request.QueryString("FromReminders") = "true" Then
                    Session("POID") = Request.QueryString("POID")
                    TxtBxAjxListPON.Text() = GetPONumber(Session("POID"))
                    Call lnkBtnView_Click(Nothing, Nothing)
                    Call TxtBxAjxPON_TextChanged(Nothing, Nothing)
                End If
            End If

        Else
            ' On post back the address is logged once and the field is cleared.
            If hdnEmailSendTo.Value <> "" Then
                WriteToEventLogFile(HttpContext.Current.Session("gs_UserID").ToString(), "Email", "Email Send To", hdnEmailSendTo.Value)
                hdnEmailSendTo.Value = "" 'for email sent not clicking twice
            End If


        End If

        txtDecPlaces.Value = HttpContext.Current.Session("DecimalPlacesForAmounts")
        ' An unset NewPOCloneID compares equal to "", so nothing is loaded. If ff_GetPreviousPONOs
        ' fails, the page returns to new mode and Exit Sub skips the filter, attachment and
        ' HiddenFieldPOID steps below. On success the link states follow the permission flags, and
        ' the ID is cleared so it acts only once.
        If Session("NewPOCloneID") <> "" Then
            If Not ff_GetPreviousPONOs(Session("NewPOCloneID"), True) Then
                TxtPONOAjx.Enabled = True
                TxtPONOAjx.Visible = True
                TxtBxAjxListPON.Visible = False
                Session("OprsnMode") = "new"
                fp_NewMode()
                Exit Sub
            Else
                fp_ToggleShipToLabelText()
                Session("OprsnMode") = ""
                lnkUpdate.Enabled = Session("giPurchaseOrder_AllowUpdate")
                LnkClone.Enabled = Session("giPurchaseOrder_AllowAddNew")
                Session("NewPOCloneID") = ""
            End If
        End If

        ' Any exception in this block is ignored, so the rest of Page_Load still runs.
        ' FromFilterPage and Control_ID are cleared after use, so the filter refresh and the focus
        ' script happen once.
        Try
            If Session("FromFilterPage") = True Then
                chkFilters_CheckedChanged(Nothing, Nothing)
                Session("FromFilterPage") = False
                If Session("Control_ID") <> "" Then
                    Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), _
                       "Alert Message", "<script language=Javascript>document.getElementById('" & Session("Control_ID") & "').focus();</script>")
                    Session("Control_ID") = ""
                End If
            End If
        Catch ex As Exception

        End Try

        ' An attachment-delete post back removes files for the PO number kept in ViewState and
        ' exits, skipping the HiddenFieldPOID step and the tooltip. Otherwise the history link is
        ' shown or hidden by the caption of LnkBtnViewPO; any other caption leaves it unchanged.
        If Request.Form("hid_f") <> Nothing AndAlso Request.Form("hid_f") = "1" Then
            gp_DeleteAttachedFiles(ViewState("PONumberDeletd"), "Purchase Order", FileAttachmentEntryType.Purchase_Order)
            Exit Sub
        ElseIf LnkBtnViewPO.Text = "View Previous POs" Then
            LnkBttnPOhistory.Visible = False
        ElseIf LnkBtnViewPO.Text = "Create New PO" Then
            LnkBttnPOhistory.Visible = True
        End If

        ' Any value other than "3" is taken as a POID to load. Braces are stripped, the PO number
        ' is looked up, and the field is set back to "3" so the same PO is not reloaded on the
        ' next post back.
        If HiddenFieldPOID.Value <> "3" Then
            Dim pid As String = HiddenFieldPOID.Value().Replace("{", "").Replace("}", "").Trim()
            TxtBxAjxListPON.Text = GetPONumber(pid)
            Session("POID") = pid
            HiddenFieldPOID.Value = "3"
            TxtBxAjxPON_TextChanged(Nothing, Nothing)
        End If
        LinkBtnRI.ToolTip = "Receive Items"

    End Sub
    ''' <summary>
    ''' Returns the PO number for a POID, or "" when the text is not a GUID or the query throws; the
    ''' exception is logged first. The text placed in the SQL is always the parsed GUID's formatted
    ''' form, never the raw input. The SQL provider takes it as a quoted string, and other providers
    ''' use the {guid {...}} literal.
    ''' </summary>
    Private Function GetPONumber(ByVal POID As String)
        Try
            Dim sSQL As String = ""
            Dim gPOID As Guid

            If Not Guid.TryParse(POID, gPOID) Then
                Return ""
            End If
            POID = gPOID.ToString()

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                sSQL = "SELECT PONumber FROM PurchaseOrder WHERE POID = '{" & POID & "}';"
            Else
                sSQL = "SELECT PONumber FROM PurchaseOrder WHERE POID = {guid {" & POID & "}};"
            End If

            Return gf_ExecuteQueryScalar(sSQL, Session("cnGlobal")).ToString

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return ""
    End Function

#End Region
#Region "fp_SetCustomLabels"
    ''' <summary>
    ''' Each label falls back to its default text when its custom session label is empty or unset.
    ''' The grid header uses fixed column index 4, and the grid is rebound so that header shows.
    ''' </summary>
    Sub fp_SetCustomLabels()
        lblVendorID.Text = If(Session("VNDRCustonLabel") = "", "Vendor ID:", Session("VNDRCustonLabel") & " ID:")
        lblProjID.Text = If(Session("gs_Project_CusLabels_0") = "", "Project ID:", Session("gs_Project_CusLabels_0") & " ID:")
        GridPODetail.Columns(4).HeaderText = If(Session("gs_Project_CusLabels_0") = "", "Project ID:", Session("gs_Project_CusLabels_0") & " ID:")
        GridPODetail.DataBind()
        fp_ToggleShipToLabelText()
        FilterAct.Text = "Filters (" & Session("Activity_CustomLabel") & ")/"
        FilterExp.Text = "(" & Session("EC_CustomLabel") & ")"
    End Sub
#End Region

    ''' <summary>
    ''' All flags start as allowed. They are narrowed only when security is on and the user is not
    ''' SUPERVISOR. The security string is then read as one digit per position, and a 0 at a
    ''' position removes that right. This method reads positions 0 to 8, 11 and 12.
    ''' </summary>
    Private Function fp_getUserSecurity_PurchaseOrder(ByVal UID As String) As Boolean
        Dim sUserSecurityString As String
        ' The array has 14 slots, indexes 0 to 13. The loop below presets indexes 0 to 12 to 1,
        ' and the string "1" converts to the byte 1.
        Dim aSecurity(13) As Byte
        Dim iCtr As Int16
        Dim iCharCntr As Int16

        'Initialize the userr security array ... 
        Session("giPurchaseOrder_AllowRead") = True
        Session("giPurchaseOrder_AllowUpdate") = True
        Session("giPurchaseOrder_AllowAddNew") = True
        Session("giPurchaseOrder_AllowDelete") = True
        Session("giPurchaseOrder_AllowPrint") = True
        Session("giPurchaseOrder_AllowRI") = True
        Session("giPurchaseOrder_AllowApprove") = True
        Session("giPurchaseOrder_AllowSubmit") = True
        Session("giPurchaseOrder_AllowEditApprovedPO") = True
        Session("giPO_SkipEmployeeControl") = True
        Me.ViewState("giPO_AllowViewHistory") = True


        Try

            For iCtr = 0 To 12
                aSecurity(iCtr) = "1"
            Next
            'ACCESS RIGHT SETTINGS
            'to read the current user access rights from the database
            If Session("gb_SecurityOn") = True And Session("gs_UserID").ToString.ToUpper <> "SUPERVISOR" Then
                sUserSecurityString = gf_GetSecuritySettings(44, UID, Session("cnGlobal"), True, False)

                'to add the missing | operator .. in the string
                sUserSecurityString = sUserSecurityString.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
                ' This Mid drops both the first and last character. For example "|0|1|1|" (7
                ' characters) becomes "0|1|1", and the Step 2 loop then reads the digits at
                ' offsets 0, 2 and 4.
                If Left(sUserSecurityString, 1) = "|" Then
                    sUserSecurityString = Mid(sUserSecurityString, 2, sUserSecurityString.Length - 2)
                End If
                For iCtr = 0 To Len(Trim(sUserSecurityString)) - 1 Step 2
                    'to ignore the off-the-chart security settings
                    Try
                        ' The preset to 1 stays in place when the next assignment fails. That
                        ' happens for a non-numeric character or an index past 13. Both failures
                        ' are swallowed, so such positions count as allowed.
                        aSecurity(iCharCntr) = "1"
                    Catch
                    End Try
                    Try
                        aSecurity(iCharCntr) = sUserSecurityString.Substring(iCtr, 1)
                    Catch
                    End Try
                    iCharCntr = iCharCntr + 1
                Next

                ' A 0 in position 0 denies reading, and the page ends right away.
                If aSecurity(0) = 0 Then
                    Session("giPurchaseOrder_AllowRead") = False            'No read allowed
                End If
                'Throw access denied message and exit the page as the user should not have got 
                'to this page
                If Session("giPurchaseOrder_AllowRead") = False Then
                    Me.MaintainScrollPositionOnPostBack = False
                    Response.Write(gs_SecurityPermissionMessage)
                    Response.End()
                End If

                'Write permissions ..
                If aSecurity(1) = 0 Then
                    Session("giPurchaseOrder_AllowUpdate") = False          'Cannot update
                End If
                If aSecurity(2) = 0 Then
                    Session("giPurchaseOrder_AllowAddNew") = False          'Cannot add new
                End If
                If aSecurity(3) = 0 Then
                    Session("giPurchaseOrder_AllowDelete") = False          'Cannot delete
                End If
                If aSecurity(4) = 0 Then
                    Session("giPurchaseOrder_AllowPrint") = False           'Cannot print
                End If
                If aSecurity(5) = 0 Then
                    Session("giPurchaseOrder_AllowRI") = False           'Cannot Receive Item
                End If

                If aSecurity(7) = 0 Then
                    Session("giPurchaseOrder_AllowApprove") = False        'Cannot approve
                End If

                If aSecurity(8) = 0 Then
                    Session("giPurchaseOrder_AllowEditApprovedPO") = False        'Cannot Edit approved PO
                End If

                If aSecurity(11) = 0 Then
                    Session("giPurchaseOrder_AllowSubmit") = False        'Cannot Submit
                End If


                'DO NOT CONTROL WHO SHOULD BE SKIPPED
                If Session("gs_ProdFlavor") = "BAS" OrElse Session("gs_ProdFlavor") = "LITE" Then
                    Session("giPO_SkipEmployeeControl") = True
                Else
                    Session("giPO_SkipEmployeeControl") = CBool(aSecurity(6))
                End If

                'To control the printing of POs
                If Session("giPurchaseOrder_AllowPrint") = False Then
                    lnkPrint.Enabled = False
                    lnkPrintSV1.Enabled = False
                    lnkPrintSV2.Enabled = False
                    lnkPrintSV3.Enabled = False
                    lnkPrintSV4.Enabled = False
                End If

                If aSecurity(12) = 0 Then
                    Me.ViewState("giPO_AllowViewHistory") = False        'Cannot view history
                End If

            End If
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End Try
    End Function

End Class
