Partial Public Class PurchaseOrder_PurchaseOrder
  Inherits BasePage

    Protected WithEvents lnkPrint As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkOptions As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents lnkUpdate As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents LnkSave As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkBtnRI As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSubmit As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents LnkBttnPOhistory As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkWorkFlow As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDelete As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents LnkClone As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkAddLineItem As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents chkFilters As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lnkViewGeneralPOTab As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkViewPreviousPOTab As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtShipToAjx As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ImgListShipToAddress As Global.System.Web.UI.WebControls.Image
    Protected WithEvents TxtAjxVendor As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents imgListVendorID As Global.System.Web.UI.WebControls.Image
    Protected WithEvents cmbShipTo As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cmbPaymentTerm As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents TxtPONOAjx As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents LnkBtnViewPO As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents ChkIsActive As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents TxtBxAjxListPON As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ImgListPONOS As Global.System.Web.UI.WebControls.Image
    Protected WithEvents FilterClient As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents FilterProjAddrs As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtProjectIDajxForPoDet As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemIDajxForPoDet As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ImgListItemForPoDet As Global.System.Web.UI.WebControls.Image
    Protected WithEvents GridPODetail As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents pnlGridPreviousPOs As Global.System.Web.UI.WebControls.Panel

    ''' <summary>
    ''' Builds the employee list that the vendor textbox's autocomplete reads from
    ''' Session("VendorIDsTableAjax"), the same key that Page_PreRender passes to GetItems, so this
    ''' must run before the user types. Any exception is swallowed, and the session entry then keeps
    ''' whatever it held before.
    ''' </summary>
    Private Sub fp_FillAjaxControls()
        'this function shall fill controls to be used  in ajax call
        Dim ldtTable As DataTable = Nothing
        Dim lsAjaxScript As String = String.Empty
        Dim lsSQLForAjaxTable As String = String.Empty
        Dim lsEmpFilter As String

        Try

            'Vendor ID Filter
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' On the SQL provider, names are wrapped in coalesce so a NULL first or last name
                ' does not blank the whole ID. Each row becomes "EmployeeID |. First |. Last", for
                ' example "E01 |. Ann |. Lee".
                lsSQLForAjaxTable = "SELECT EmployeeID + ' |. ' + coalesce(EmpFName,'') + ' |. '  + coalesce(EmpLName,'') as ID"
            Else
                ' Other providers build the same " |. " separated string with the & operator; the
                ' doubled quotes are VB escapes that put double-quoted literals into the SQL.
                lsSQLForAjaxTable = "SELECT EmployeeID & "" |. "" & EmpFName & "" |. ""  & EmpLName as ID"
            End If

            ' The WHERE clause is opened here so the optional employee filter below can be
            ' appended with AND. Only rows with IsSub = -1 and a Status that is either NULL or
            ' 'Active' qualify.
            lsSQLForAjaxTable = lsSQLForAjaxTable & " FROM Employee WHERE ( IsSub = -1 AND (Status IS NULL OR Status='Active')) "

            ' The per-user setting is looked up by the upper-cased user ID, and its text is placed
            ' verbatim inside IN (...), so it has to be a ready SQL list such as 'E01','E02'.
            lsEmpFilter = gf_GetSettings(Session("cnGlobal"), "EMP_FILTERS", _
                                         "", True, UCase(Session("gs_UserID")), False)

            ' The employee filter applies only when the filters box is checked and the setting is
            ' non-empty; otherwise every qualifying employee is returned.
            If chkFilters.Checked = True AndAlso lsEmpFilter <> "" Then
                lsSQLForAjaxTable &= " AND EmployeeID IN (" & lsEmpFilter & ") "
            End If

            lsSQLForAjaxTable &= " ORDER BY EmployeeID;"

            ldtTable = gf_GetDataTable(Session("CnGlobal"), _
                                       lsSQLForAjaxTable, 1, 10, 1000, True)

            ' Stored in session rather than bound to a control, because client script requests the
            ' table by this key name.
            Session("VendorIDsTableAjax") = ldtTable
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs after postback event handlers, so the client scripts and visibility set here reflect
    ''' the final control state of each request and are rebuilt on every request.
    ''' </summary>
    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        ' The PO lookup image is shown only alongside its textbox. Focusing the box posts back
        ' only when client script has set the hidden field HiddnDoPostBkPONO to 1.
        If TxtBxAjxListPON.Visible = True Then
            TxtBxAjxListPON.Attributes.Add("onfocus", "if(document.getElementById('HiddnDoPostBkPONO').value==1) __doPostBack('TxtBxAjxListPON','');")
            ImgListPONOS.Visible = True
        Else
            ImgListPONOS.Visible = False
        End If

        ' The autocomplete="off" attribute keeps the browser's own suggestions from covering the
        ' lstMatch list that GetItems fills.
        TxtAjxVendor.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'VendorIDsTableAjax',true)")
        TxtAjxVendor.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','TxtAjxVendor')")
        TxtAjxVendor.Attributes.Add("autocomplete", "off")

        If Session("SetShipToAddrs_AjxAttribs") = True Then
            Call fp_SetAjaxAttributes()
        End If

        ' Both branches build the same popup scripts and differ only in flts=True or flts=False,
        ' which tells the full-list popup whether to apply filters. cmbShipTo's index chooses the
        ' list: 0 clients, 1 warehouse, 2 project addresses. Index 3, or no selection, adds no
        ' OnClick here. FilterClient is shown only for clients and FilterProjAddrs only for
        ' project addresses.
        If chkFilters.Checked = True Then
            Select Case Me.cmbShipTo.SelectedIndex
                Case 0 'Clients
                    ImgListShipToAddress.Attributes.Add _
                    ("OnClick", "javascript:GetFullList('txtBx=5&ReqObj=0&reqtextbxName=txtShipToAjx&flts=True&ShowActiveClientsOnly=yes&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','divFullList','txtShipToAjx');")
                    FilterClient.Visible = True
                    FilterProjAddrs.Visible = False
                Case 1 'warehouse
                    ImgListShipToAddress.Attributes.Add _
                    ("OnClick", "javascript:GetFullList('txtBx=12&ReqObj=0&reqtextbxName=txtShipToAjx&flts=True&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','divFullList','txtShipToAjx');")
                    FilterClient.Visible = False
                    FilterProjAddrs.Visible = False
                Case 2 'Project Addresses
                    FilterClient.Visible = False
                    FilterProjAddrs.Visible = True
                    ImgListShipToAddress.Attributes.Add _
                    ("OnClick", "javascript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=txtShipToAjx&flts=True&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','divFullList','txtShipToAjx');")
                Case 3 'IMS (Company)
                    FilterClient.Visible = False
                    FilterProjAddrs.Visible = False
            End Select
            ImgListItemForPoDet.Attributes.Add("OnClick", _
                                               "javascript:GetFullList('txtBx=19&ReqObj=0&reqtextbxName=txtItemIDajxForPoDet&flts=True&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','divFullList','txtItemIDajxForPoDet',true);")

            ' Unlike the ship-to and item popups, the vendor popup query carries no
            ' SkipEmployeeControl value.
            imgListVendorID.Attributes.Add _
                ("OnClick", "javascript:GetFullList('txtBx=1&ReqObj=2&reqtextbxName=TxtAjxVendor&EmpMNGR=True&status=1&CRul=False&flts=True','divFullList','TxtAjxVendor');")
        Else
            ' Mirror of the branch above with flts=False; keep the two in step when changing
            ' either.
            Select Case Me.cmbShipTo.SelectedIndex
                Case 0 'Clients
                    ImgListShipToAddress.Attributes.Add _
                    ("OnClick", "javascript:GetFullList('txtBx=5&ReqObj=0&reqtextbxName=txtShipToAjx&flts=False&ShowActiveClientsOnly=yes&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','divFullList','txtShipToAjx');")
                    FilterClient.Visible = True
                    FilterProjAddrs.Visible = False
                Case 1 'warehouse
                    ImgListShipToAddress.Attributes.Add _
                    ("OnClick", "javascript:GetFullList('txtBx=12&ReqObj=0&reqtextbxName=txtShipToAjx&flts=False&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','divFullList','txtShipToAjx');")
                    FilterClient.Visible = False
                    FilterProjAddrs.Visible = False
                Case 2 'Project Addresses
                    ImgListShipToAddress.Attributes.Add _
                    ("OnClick", "javascript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=txtShipToAjx&flts=False&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','divFullList','txtShipToAjx');")
                    FilterClient.Visible = False
                    FilterProjAddrs.Visible = True
                Case 3 'IMS (Company)
                    FilterClient.Visible = False
                    FilterProjAddrs.Visible = False
            End Select
            ImgListItemForPoDet.Attributes.Add("OnClick", _
                                               "javascript:GetFullList('txtBx=19&ReqObj=0&reqtextbxName=txtItemIDajxForPoDet&flts=false&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','divFullList','txtItemIDajxForPoDet',true);")
            imgListVendorID.Attributes.Add _
                ("OnClick", "javascript:GetFullList('txtBx=1&ReqObj=2&reqtextbxName=TxtAjxVendor&EmpMNGR=True&status=1&CRul=False&flts=false','divFullList','TxtAjxVendor');")

        End If

        ' Each of these three textboxes posts back on focus only when its own hidden flag field
        ' holds 1, so ordinary focus changes cause no round trip.
        txtItemIDajxForPoDet.Attributes.Add("onfocus", "if(document.getElementById('HiddencDoPostBackActivity').value==1) __doPostBack('txtItemIDajxForPoDet','');")

        txtShipToAjx.Attributes.Add("onfocus", "if(document.getElementById('Hidden3').value==1) __doPostBack('txtShipToAjx','');")

        txtProjectIDajxForPoDet.Attributes.Add("onfocus", "if(document.getElementById('HiddencDoPostBackProject').value==1) __doPostBack('txtProjectIDajxForPoDet','');")

        ' The item and project autocompletes read session tables under the names given here, which
        ' are filled outside this file.
        txtItemIDajxForPoDet.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'ActivityExpenseTableAjx',true)")
        txtItemIDajxForPoDet.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtItemIDajxForPoDet')")
        txtItemIDajxForPoDet.Attributes.Add("autocomplete", "off")

        txtProjectIDajxForPoDet.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'cProjectTableAjaxForPoDetails',true)")
        txtProjectIDajxForPoDet.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtProjectIDajxForPoDet')")
        txtProjectIDajxForPoDet.Attributes.Add("autocomplete", "off")

        ' The PO number box uses GetItemsExistingPO against the 'POIDTableAjax' table instead of
        ' the generic GetItems.
        TxtBxAjxListPON.Attributes.Add("onkeyup", "javascript:GetItemsExistingPO(this,event,'POIDTableAjax',true)")

        TxtBxAjxListPON.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','TxtBxAjxPON')")
        TxtBxAjxListPON.Attributes.Add("autocomplete", "off")

        TxtAjxVendor.Attributes.Add("onfocus", "if( document.getElementById('Hidden2').value==1) __doPostBack('TxtAjxVendor','');")

        ' The href is dropped so the clone link does not post back; when enabled, it opens POClone
        ' in a popup instead. It needs a non-empty Session("POID") to get an onclick.
        LnkClone.Attributes.Remove("href")
        If LnkClone.Enabled = True Then
            If Not Session("POID") Is Nothing AndAlso Not String.IsNullOrEmpty(Session("POID").ToString()) Then
                Dim val As String
                ' The PO number is taken from whichever textbox applies under the "Create New PO"
                ' caption test, which fp_AttributesForInactivatingPO also uses.
                val = If(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text)
                ' URL-encoding first and then JavaScript-encoding keeps the value from breaking
                ' either the query string or the script literal. For example, "A&B 1" becomes
                ' "A%26B+1".
                val = Global.System.Web.HttpUtility.JavaScriptStringEncode(Global.System.Web.HttpUtility.UrlEncode(val))
                LnkClone.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../PurchaseOrder/POClone.aspx?PONumberToBeCloned=" & val & "&POID=" & Session("POID").ToString() & "','POClone','status=0,top=300,left=250,toolbar=0,height=470,scrollbars=0,resizable=0, width=450'); Nwnd.focus();")
            End If
        Else
            LnkClone.Attributes.Remove("href")
        End If

        ' The warning for inactivating a PO is wired only while the active box is checked.
        If ChkIsActive.Checked = True Then
            Call fp_AttributesForInactivatingPO()
        End If

        lnkDelete.Attributes.Remove("onclick") 'to avoid script close parent when the Delete button is 
        'clicked in the firefox[Happens due to the enabling the attributes and modules off]

        Dim lsPONUmber As String = If(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text)
        ' The history popup is wired only when the link is visible and ViewState grants view
        ' permission. Without permission, the tooltip explains the refusal and the click script is
        ' removed. With permission but no Session("POID"), no script is added.
        If LnkBttnPOhistory.Visible = True Then
            If Me.ViewState("giPO_AllowViewHistory") = True Then
                If Not Session("POID") Is Nothing Then
                    LnkBttnPOhistory.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../PurchaseOrder/POTransHistory.aspx?ParamPOID=" & Session("POID").ToString() & "&TermID=" & cmbPaymentTerm.SelectedValue & " &ParamchkShowAll=" & True & "','ReceiveItems','status=0,top=200,left=50,toolbar=0,width=930,height=500,scrollbars=1,resizable=0');Nwnd.focus();")
                End If
            Else
                LnkBttnPOhistory.ToolTip = "Cannot view history due to Security Setting,please contact system administrator."
                LnkBttnPOhistory.Attributes.Remove("onclick")
            End If
        Else
            LnkBttnPOhistory.Attributes.Remove("onclick")
        End If
        ' Normalising a missing value to "" lets the ToString call below run without a Nothing
        ' check.
        If Me.ViewState("guidPOID") Is Nothing Then Me.ViewState("guidPOID") = ""

        If Me.ViewState("guidPOID").ToString() <> "" Then
            ' The workflow window receives the PO guid as pTEID; with no guid, the href is removed
            ' so the link does nothing.
            lnkWorkFlow.Attributes.Add("href", "javascript:var Nwnd= window.open('../Workflow/frmWorkflow.aspx?pFromScreen=fromTEScreen&pTEID=" + Me.ViewState("guidPOID").ToString() + "','Workflow','status=0,top=200,left=50,toolbar=0,width=955,height=740,scrollbars=1,resizable=0');Nwnd.focus();")
        Else
            lnkWorkFlow.Attributes.Remove("href")
        End If

        ' Button Visibility based on their Enabled property
        LnkSave.Visible = LnkSave.Enabled
        ' These assignments must come before the grid check below, which can hide several of the
        ' same buttons again regardless of their enabled state.
        lnkUpdate.Visible = lnkUpdate.Enabled
        LinkBtnRI.Visible = LinkBtnRI.Enabled
        lnkSubmit.Visible = lnkSubmit.Enabled
        lnkDelete.Visible = lnkDelete.Enabled
        LnkClone.Visible = LnkClone.Enabled
        lnkAddLineItem.Visible = lnkAddLineItem.Enabled

        ' Reads the grid's inline display style without regard to case. Any value other than
        ' "block" hides the line-item actions, options and print, while LnkSave and lnkUpdate keep
        ' their enabled-based visibility.
        If GridPODetail.Style("display").ToString().ToLower() <> "block" Then
            lnkOptions.Visible = False
            LinkBtnRI.Visible = False
            lnkSubmit.Visible = False
            lnkAddLineItem.Visible = False
            LnkClone.Visible = False
            lnkDelete.Visible = False
            lnkPrint.Visible = False
        Else
            lnkOptions.Visible = True
            lnkPrint.Visible = True
        End If

        ' Checked last so that an open previous-PO panel hides options and print even when the
        ' detail grid is shown.
        If pnlGridPreviousPOs.Style("display").ToString().ToLower() = "block" Then
            lnkOptions.Visible = False
            lnkPrint.Visible = False
        End If

        ' The tab links post back explicitly under their own IDs, so the server raises their click
        ' events.
        lnkViewPreviousPOTab.Attributes.Add("onclick", "javascript:__doPostBack('lnkViewPreviousPOTab','')")
        lnkViewGeneralPOTab.Attributes.Add("onclick", "javascript:__doPostBack('lnkViewGeneralPOTab','')")
    End Sub

    ''' <summary>
    ''' Counts receipt rows for the current PO by joining the header to its details and their
    ''' receipts. If any exist, clicking ChkIsActive calls the client function
    ''' MsgInCaseChangedToInactivePO with the custom PO label; otherwise any click script is
    ''' removed.
    ''' </summary>
    Public Sub fp_AttributesForInactivatingPO()
        Dim lsSql As String

        ' In "new" mode the check is skipped entirely, leaving the checkbox's click attribute as
        ' it was.
        If Session("OprsnMode") = "new" Then Exit Sub

        ' Single quotes in the PO number are doubled, so O'Neil-1 is sent as 'O''Neil-1'. The
        ' count is taken over receipt rows, so two detail lines with one receipt each give 2.
        lsSql = "SELECT Count(PurchaseOrder.PONumber) " _
               & "FROM (PurchaseOrder  INNER JOIN PurchaseOrderDetail ON PurchaseOrder.POID = " _
               & " PurchaseOrderDetail.POID) INNER JOIN PurchaseOrderReceived ON PurchaseOrderDetail.PODetailID = PurchaseOrderReceived.PODetailID " _
               & "WHERE PurchaseOrder.PONumber='" & Replace(If(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text), "'", "''") & "' ;"

        ' The scalar is requested as "Double" and converted with CInt; any value above zero counts
        ' as received.
        Dim liCount As Integer = CInt(gf_ExecuteQueryScalar(lsSql, Session("cnGlobal"), "Double"))
        If liCount > 0 Then
            ' Any earlier click script is removed before the warning handler is set.
            ChkIsActive.Attributes.Remove("onclick")
            ChkIsActive.Attributes.Add("onclick", "javascript:MsgInCaseChangedToInactivePO('" & Session("PurchaseOrder_CustomLabel") & "')")
        Else
            ChkIsActive.Attributes.Remove("onclick")
        End If
    End Sub

End Class
