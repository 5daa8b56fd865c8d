' Code-behind for the client edit page, which prepares the form for either an existing client or a
' new one. The handlers and helpers share state through Session: "ClientMode" ("Edit" or anything
' else, treated as new), "cClientID", and a set of permission flags that enable buttons, show cost
' labels or end the response. Startup helpers fill combos and labels, apply input masks, and
' attach client-side scripts. Tab buttons record a panel number in the PanelToShow element and
' cancel their own postback. The New, Cancel, Close and Delete paths reset the form, redirect back
' to the list, or remove the record after checking for linked projects.
Imports System.Data.OleDb
Imports BQTimeLock2017Netx64.HTMLEditor
Imports System.IO
Imports System.Web.Security.AntiXss
Partial Public Class Client_Edit
    Inherits BasePage


    ''' <summary>
    ''' Runs its work only on the first request; any exception is swallowed, so a failure part way
    ''' leaves the remaining steps undone without notice.
    ''' </summary>
    Private Sub fp_ClientDetailsLoad()
        'Purpose        :   This method is called to load the cutsom labels and company config details     
        'Parameters     :    
        'Date Created	:   25.03.2008
        'Reference      :   Others
        'Revision Log	:   Error Number Passed - 2011,2012,2013
        '26072010       : Recompiled method to compare with Sessions
        Try
            ' On postbacks the lists and label text are not rebuilt here.
            If Not Page.IsPostBack Then

                ' The Session flag is converted to Boolean by late binding, so a missing key
                ' leaves the link disabled.
                lnkUpdate.Enabled = Session("AllowUpdate_Client")
                ' Fills the terms list only when it has no data source yet, so a list already
                ' bound earlier in the request is not bound twice.
                If ddClientTerm.DataSource Is Nothing Then
                    gp_FillTermsCombo(ddClientTerm, True, True)
                End If
                gp_FillCurrencyCombo(ddClientCurrency)
                fp_DisplayCustomLabelsClientDetails()

                chkJointInvoice.Text = "Default to Joint Invoice"

            End If

        Catch ex As Exception
            'CURRENTLY ERROR IS SUPPRESSED (SIDE EFFECT OF INTERFERING WITH BROWSER BACK STACK)
        End Try

    End Sub
    ''' <summary>
    ''' For phone, mobile and fax, the mask found by gf_chkMask is stored in Session under a
    ''' per-field key and handed to gf_SetMaskAttributes. When that returns False, the box gets the
    ''' generic checkPhoneFax key filter instead. The tax rate boxes get focus, blur and numeric key
    ''' handlers, and the name and custom boxes are cleaned in the browser on blur.
    ''' </summary>
    Private Sub fp_ControlAttributesClientDetails()
        'Purpose		:  To Set Mask attributes
        'Date   		:	01-24-2007
        'Revisions	    :	7-2-2008 Revised to support localized masks

        'Client Details Tab
        Session("ClientMainPhoneFrmt") = gf_chkMask("Client", "Main Contact Phone")
        ' Fallback only: checkPhoneFax is attached only when no mask was applied, so a masked box
        ' does not get both filters.
        If Not gf_SetMaskAttributes(Me.txtPhone, Session("ClientMainPhoneFrmt")) Then
            Me.txtPhone.Attributes.Add("onkeypress", "javascript:return checkPhoneFax(event)")
        End If
        Session("ClientDetMobileFrmt") = gf_chkMask("Client", "Mobile")
        If Not gf_SetMaskAttributes(Me.txtMobile, Session("ClientDetMobileFrmt")) Then
            Me.txtMobile.Attributes.Add("onkeypress", "javascript:return checkPhoneFax(event)")
        End If
        Session("ClientDetFaxFrmt") = gf_chkMask("Client", "Fax")
        If Not gf_SetMaskAttributes(Me.txtFax, Session("ClientDetFaxFrmt")) Then
            Me.txtFax.Attributes.Add("onkeypress", "javascript:return checkPhoneFax(event)")
        End If
        ' RatesEdited is given the control id as a literal string, so renaming MainServiceTax or
        ' MainExpenseTax means changing these strings too.
        MainServiceTax.Attributes.Add("onfocus", "javascript:Focused(this)")
        MainServiceTax.Attributes.Add("onblur", "javascript:RatesEdited('MainServiceTax');")
        MainServiceTax.Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")
        MainExpenseTax.Attributes.Add("onfocus", "javascript:Focused(this)")
        MainExpenseTax.Attributes.Add("onblur", "javascript:RatesEdited('MainExpenseTax');")
        MainExpenseTax.Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")

        ' Focused and CleanString receive the element itself through "this", so they need no id.
        txtExt.Attributes.Add("onfocus", "javascript:Focused(this)")
        txtExt.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtFName.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtLastName.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtOther3.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtOther4.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtOther5.Attributes.Add("onblur", "javascript:CleanString(this)")

    End Sub
    ''' <summary>
    ''' Each custom caption replaces the default label text only when its Session value is
    ''' non-blank. Appending "" turns a missing key into an empty string before Trim. For example, a
    ''' value of "Region" for key 3 makes lblClientOther3 read "Region:". Keys 6 and 7 are not read
    ''' here.
    ''' </summary>
    Private Sub fp_DisplayCustomLabelsClientDetails()
        Try
            If Trim(Session("Client_CustomLabel_3") & "") <> "" Then
                lblClientOther3.Text = Session("Client_CustomLabel_3") & ":"
            End If
            If Trim(Session("Client_CustomLabel_4") & "") <> "" Then
                lblClientOther4.Text = Session("Client_CustomLabel_4") & ":"
            End If
            If Trim(Session("Client_CustomLabel_5") & "") <> "" Then
                lblClientOther5.Text = Session("Client_CustomLabel_5") & ":"
            End If
            If Trim(Session("Client_CustomLabel_8") & "") <> "" Then
                Me.lblClientMST.Text = Session("Client_CustomLabel_8") & ":"
            End If
            If Trim(Session("Client_CustomLabel_9") & "") <> "" Then
                Me.lblClientMET.Text = Session("Client_CustomLabel_9") & ":"
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Applies the user's client permissions to the buttons. It can stop the whole request when use
    ''' of the client screen is denied. Errors are swallowed, so a bad flag value leaves later
    ''' settings unapplied.
    ''' </summary>
    Private Sub fp_ImplementClientSecurity()
        'Purpose   : To Enable/disable buttons depending on the security Settings
        'Date      : 26/09/2007
        Try
            ' New, Save and Clone all follow the same add-new permission, while both contact
            ' controls are always enabled at this point.
            lnkNew.Enabled = Session("AllowAddNew_Client")
            lnkSave.Enabled = Session("AllowAddNew_Client")
            lnkClone.Enabled = Session("AllowAddNew_Client")
            cmdContact.Enabled = True
            LnkContact.Enabled = True

            ' Access is denied only when the key exists and equals False. A missing key lets the
            ' page continue.
            If Not Session("AllowToUse_Client") Is Nothing Then
                If Session("AllowToUse_Client") = False Then
                    MaintainScrollPositionOnPostBack = False
                    ' The message is written directly to the response and Response.End stops the
                    ' page, so nothing else renders after it.
                    Response.Write(gs_SecurityPermissionMessage)
                    Response.End()
                End If
            End If
            ' The default group box and its picker are locked only when the key is present and not
            ' True. Removing onclick keeps the picker image from opening the list in the browser.
            If Not Session("AllowGroupUpdate_Client") Is Nothing Then
                If Session("AllowGroupUpdate_Client") = True Then
                    txtClientDefaultGroup.Enabled = True
                    imgLstDefaultGroup.Enabled = True
                Else
                    txtClientDefaultGroup.Enabled = False
                    imgLstDefaultGroup.Enabled = False
                    imgLstDefaultGroup.Attributes.Remove("onclick")
                End If
            End If
            'TRMOBILE-1459 added condition to show cost values and labels when admin setting for user group
            If Not Session("showCostOnAccountTabclient") Then
                ' This block is entered only when the flag is falsy, so every assignment here sets
                ' Visible to False. When the flag is true, the cost labels keep the visibility set
                ' in the markup.
                Me.LabelCostth.Visible = Session("showCostOnAccountTabclient")
                Me.lblNetLaborCost.Visible = Session("showCostOnAccountTabclient")
                Me.lblExtraLaborCost.Visible = Session("showCostOnAccountTabclient")
                Me.lblTotLbrCostAmt.Visible = Session("showCostOnAccountTabclient")
                Me.lblExpCost.Visible = Session("showCostOnAccountTabclient")
                Me.lblExtraExpCost.Visible = Session("showCostOnAccountTabclient")
                Me.lblTotExpCostAmt.Visible = Session("showCostOnAccountTabclient")
                Me.lblTotalCost.Visible = Session("showCostOnAccountTabclient")
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Switches the toolbar between two layouts. Edit shows Update, Next, Previous, attachments and
    ''' contacts. Any other mode shows Save and disables contacts. It then hides the Accounts and
    ''' Details panels through inline display:none, so they stay hidden until the client-side tab
    ''' scripts reveal them.
    ''' </summary>
    Private Sub fp_HideShowControls()
        'Purpose   : To Hide/show controls on the form, For making the form more user friendly.
        Try
            ' Any value other than "Edit", including a missing key, falls to the new-client
            ' branch.
            If Session("ClientMode") = "Edit" Then  ' if client is in Edit Mode
                lnkAttachFiles.Visible = True
                lnkSave.Enabled = False
                lnkSave.Visible = False
                lnkUpdate.Enabled = True
                lnkUpdate.Visible = True
                lnkNext.Visible = True
                lnkPrevious.Visible = True
                cmdContact.Enabled = True
                LnkContact.Enabled = True
            Else    ''if client is in New Mode
                lnkAttachFiles.Visible = False
                lnkSave.Enabled = True
                lnkSave.Visible = True
                lnkUpdate.Enabled = False
                lnkUpdate.Visible = False
                lnkNext.Visible = False
                lnkPrevious.Visible = False
                cmdContact.Enabled = False
                LnkContact.Enabled = False
            End If

            ' Clone is set from the add-new permission after the branch, so it is the same in both
            ' modes.
            lnkClone.Enabled = Session("AllowAddNew_Client")
            ClientAccounts.Style("display") = "none"
            ClientDetails.Style("display") = "none"

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only in Edit mode when TransactionTable has at least one row for the current
    ''' client id. In any other mode it returns FunRet, which is never assigned and so is False.
    ''' </summary>
    Private Function ff_CheckClientHistoryExist() As Boolean
        'Purpose        :   This method is called to check if history of a client already exists
        '               :   If it does not exist then lnkClientHistory link is disabled
        'Date Created	: 29/01/2015
        'Reference      : Others
        Dim FunRet As Boolean
        If (Session("ClientMode") & "") = "Edit" Then
            Dim strQuery As String
            Dim iCount As Integer
            ' The id is made non-null with & "" and every single quote is doubled, so an id such
            ' as AB'C becomes the literal 'AB''C'.
            strQuery = "SELECT Count(ClientID) FROM TransactionTable WHERE ClientID='" & Replace(Session("cClientID") & "", "'", "''") & "';"

            ' The scalar is requested as "Double" and narrowed to Integer on assignment; any count
            ' above zero counts as history.
            iCount = gf_ExecuteQueryScalar(strQuery, Session("cnGlobal"), "Double")
            If iCount > 0 Then
                ff_CheckClientHistoryExist = True
            Else
                ff_CheckClientHistoryExist = False
            End If

        Else
            'If Client Mode is New then Client History remains blank
            Return FunRet
        End If
    End Function
    ''' <summary>
    ''' Attaches browser-side onclick scripts to the page's buttons. Browse buttons open template
    ''' pickers that write into the named text boxes. Tab buttons call the panel script and store a
    ''' panel number in PanelToShow: 1 General, 2 Billing, 3 Other, 4 Account, 5 History, 6 Invoice
    ''' templates. Each returns false so the click does not post back.
    ''' </summary>
    Private Sub fp_ControlAttributes()
        'Purpose		:   This method sets all Control attributes
        ' 140818         : added condition is to control javascript for the history link
        cmdBrowseInv.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtInvFile');")
        ' The string passed to openInvoiceTemplate is the id of the text box that receives the
        ' chosen file, so it must match the control id.
        cmdBrowseJoint.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtJointFile');")
        ' The statements picker is opened with an inline window.open instead of
        ' openInvoiceTemplate. The query string names txtStatFile as the target box and limits the
        ' picker to rpt files under Reports.
        cmdBrowseStat.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../FolderList.aspx?frm=Statements&txtBox=txtStatFile&RootFolder=Reports&FileType=rpt&pCallingPage=Client&SelMode=File&IsAbsolutePath=False','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        cmdBrowseMI.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtMIFile');")
        ' The history link is live only when the history permission is True and the page is in
        ' Edit mode; both other paths disable it.
        If Session("AllowClientHistory") = True Then
            If Session("ClientMode") & "" = "Edit" Then
                lnkClientHistory.Enabled = True
                lnkClientHistory.Attributes.Add("onclick", "javascript:openClientHistory('ClientHistory.aspx');" &
                                                        "document.getElementById('hdnCurrentTab').value='lnkClientHistory';" &
                                                        "document.getElementById('PanelToShow').value=5;return false;")
            Else
                lnkClientHistory.Enabled = False

            End If
        Else
            lnkClientHistory.Enabled = False

        End If
        btnGeneral.Attributes.Add("onclick", "javascript:showGeneralPanel('ClientGeneral','ClientAccounts','ClientDetails','ClientBilling');document.getElementById('PanelToShow').value=1;return false;")
        btnBilling.Attributes.Add("onclick", "javascript:showBillingPanel('ClientGeneral','ClientAccounts','ClientDetails','ClientBilling');document.getElementById('PanelToShow').value=2;return false;")
        btnOther.Attributes.Add("onclick", "javascript:showOtherPanel('ClientGeneral','ClientAccounts','ClientDetails','ClientBilling');document.getElementById('PanelToShow').value=3;return false;")

        ' Without account-tab permission, the onclick script is removed, so the Account button no
        ' longer switches panels in the browser.
        If Session("AllowAccessToAccTab_Client") = True Then
            btnAccount.Attributes.Add("onclick", "javascript:showAccountPanel('ClientGeneral','ClientAccounts','ClientDetails','ClientBilling');document.getElementById('PanelToShow').value=4;return false;")

        Else
            btnAccount.Attributes.Remove("onclick")
        End If

        btnInvTemplates.Attributes.Add("onclick", "javascript:showInvTemplatePanel();document.getElementById('PanelToShow').value=6;return false;")
        ' Reads the Enabled value already set earlier in the request by the security and mode
        ' helpers. This must therefore run after them for the clone popup to match the permission.
        If lnkClone.Enabled = True Then

            lnkClone.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../Client/ClientClone.aspx','ClientClone','status=0,top=300,left=250,toolbar=0,height=250,scrollbars=0,resizable=0, width=437'); Nwnd.focus();return false;")
        Else
            lnkClone.Attributes.Remove("onclick")
        End If
        lnkHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/Client_Overview.htm',false);return false;")
        lnkPrint.Attributes.Add("onclick", "javascript: document.getElementById('hdnClientViewFocus').value=1;")

        If gf_GetSingleSecuritySetting(SecurityModuleID.ToDoTasks, 1) = True Then
            ' Uri.EscapeDataString keeps ids containing characters such as & or spaces from
            ' breaking the popup's query string; a missing id becomes an empty parameter.
            lnkTasks.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../ToDo/TasksNew.aspx?EntryType=" & 2 & "&pLinkedrecordID=" & Uri.EscapeDataString(Session("cClientID") & "") & "','TasksNew','status=0,top=20,left=212,toolbar=0,height=650,scrollbars=0,resizable=0, width=810');Nwnd.focus();")
            cmdTasks.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../ToDo/TasksNew.aspx?EntryType=" & 2 & "&pLinkedrecordID=" & Uri.EscapeDataString(Session("cClientID") & "") & "','TasksNew','status=0,top=20,left=212,toolbar=0,height=650,scrollbars=0,resizable=0, width=810');Nwnd.focus();")
        End If
        ' Both filter buttons set hdnClientViewFocus to 4 and cancel their own postback.
        FilterEmpVen.Attributes.Add("onclick", "javascript: document.getElementById('hdnClientViewFocus').value=4;return false;")
        FilterProject.Attributes.Add("onclick", "javascript: document.getElementById('hdnClientViewFocus').value=4;return false;")
        ' DEFECT FIXED 2419--Note: (s) added in text "memo" which is displayed on Insert time stamp button click
        memoTimeStamp.Attributes.Add("OnClick", "javascript:insertTimeStamp('txtCliMemo','" & Session("ShortDateTimePattern") & "');")

        'make the Journal page hyper link disable if allow access client note is unchecked at user edit/add - TMPUSRGRP-15
        If Not (Session("AllowAcsessClientNotes") = False AndAlso Session("gb_SecurityOn") = True AndAlso Session("gs_UserID").ToUpper <> "SUPERVISOR") Then
            ' The journal link is left without a script only when all three hold: notes access is
            ' False, security is on, and the user id is not SUPERVISOR in any letter case. The
            ' client id is taken from the request parameters, escaped, and sent as an empty value
            ' when absent.
            lnkViewjournal.Attributes.Add("onClick", "javascript:var Nwnd=window.open('../Project/ProjectJournal.aspx?jClientID=" & If(Request.Params("ClientID") IsNot Nothing, Uri.EscapeDataString(Request.Params("ClientID")), "") & "&ViewBy=0','ClientJournal','status=0,top=50,left=50,toolbar=0,width=980,height=650,scrollbars=0,resizable=0');  Nwnd.focus(); return false;")
        Else
            lnkViewjournal.Attributes.Remove("onclick")

        End If

    End Sub
    ''' <summary>
    ''' Puts the toolbar into the state for an existing record. Save is off, Update follows the
    ''' update permission, Clone follows the add-new permission, and both contact controls are on.
    ''' </summary>
    Private Sub fp_EnableDisable_ControlsOnEdit()
        'Purpose   : To Enable/disable buttons on the Form in Edit Mode,

        Session("MainImageCover") = False
        lnkClone.Enabled = Session("AllowAddNew_Client")
        lnkCancel.Enabled = True
        lnkSave.Enabled = False
        lnkUpdate.Enabled = Session("AllowUpdate_Client")
        cmdContact.Enabled = True
        LnkContact.Enabled = True
    End Sub
    ''' <summary>
    ''' Loads one client into the form. The id comes from the optional argument or, when that is
    ''' empty, from the ClientID query string value. Any failure outside the totals step disables
    ''' Update and shows a modal alert naming the custom client label.
    ''' </summary>
    Private Sub gridClient_EitIndexChanged(Optional ByVal pCliId As String = "")
        Try
            fp_EnableDisable_ControlsOnEdit()
            Dim sCliId As String
            If pCliId = "" Then
                sCliId = Request.QueryString("ClientID")
            Else
                sCliId = pCliId
            End If

            ' Loading happens before the fields below are adjusted, so the cleared project boxes
            ' and unchecked auto-add are not overwritten by the loaded data.
            fp_ProcessSessionVariables(True, True, sCliId) 'Get data from dataprovider and assign session variables
            ' Totals errors are caught separately so they do not reach the outer handler, which
            ' would disable Update and report the load as failed.
            Try
                fp_CalcClientTotals()
            Catch ex As Exception

            End Try
            ' The id box is disabled for an existing client, while fp_ClickNew re-enables it for a
            ' new one.
            txtCliID.Enabled = False
            txtCliCo.Focus()
            chkAutoAdd.Checked = False
            txtcProjectID.Text = "" ' clear out linked project
            txtProjCode.Text = "" ' clear out linked project
            txtProjPhase.Text = "" ' clear out linked project
        Catch ex As Exception
            lnkUpdate.Enabled = False
            ' The custom label goes through fp_JsText before it is placed inside the single-quoted
            ' script strings.
            Page.ClientScript.RegisterClientScriptBlock(GetType(Client_Edit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & fp_JsText(Session("Client_CustomLabel")) & "','Unable to load the selected " & fp_JsText(Session("Client_CustomLabel")) & " information.'); </script>")
        End Try

    End Sub
    ''' <summary>
    ''' Resets the form for a new client. It reloads session data without a client id, sets
    ''' ClientMode to "New" and clears cClientID, then mirrors the mode into ViewState. It clears
    ''' the linked project fields, recalculates totals, deselects both dropdowns, rebinds the
    ''' contacts grid and fills the default invoice templates. An exception at any step skips the
    ''' rest without notice.
    ''' </summary>
    Private Sub fp_ClickNew()

        Try
            lblSelectedClient.Visible = False
            Session("MainImageCover") = False
            lnkCancel.Enabled = True
            lnkSave.Enabled = Session("AllowAddNew_Client")
            LnkContact.Enabled = False
            lnkUpdate.Enabled = False
            lnkClone.Enabled = False
            fp_ProcessSessionVariables(True, False, "")
            ' fp_HideShowControls reads this value, so callers that want the new-client layout
            ' must call it after this method.
            Session("ClientMode") = "New"
            Session("cClientID") = ""
            ViewState("ClientOPMode") = Session("ClientMode")
            txtCliID.Enabled = True
            txtCliID.Focus()
            chkAutoAdd.Checked = False
            txtcProjectID.Text = ""
            txtProjCode.Text = ""
            txtProjPhase.Text = ""

            fp_CalcClientTotals()

            'Ensure Dropdown '(None)' Option is selected containing ID 0
            cmbsFS.SelectedItem.Selected = False
            cmbFSExp.SelectedItem.Selected = False
            fp_EnableDisableControls()

            ' The no-contacts label is shown unconditionally, since a new record has no additional
            ' contacts.
            gridAdditionalContacts.DataBind()
            lblNoAdditionalContacts.Visible = True

            'Get default Joint and Manual Invoices from Settings DB and fill them in
            ' and Leave Statment and Invoices blank because they are client specific and the flow wasn't resetting
            ' if you repeatedly clicked lnkNew button fill in the value from settings DB
            Call fp_BringGSInvTemp()


        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' The order matters: fp_ClickNew sets ClientMode to "New" first, so fp_HideShowControls then
    ''' takes its new-client branch. New is disabled last so it stays off regardless of the
    ''' permission applied earlier.
    ''' </summary>
    Private Sub lnkNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNew.Click
        fp_ClickNew()
        fp_HideShowControls()
        lnkNew.Enabled = False

    End Sub
    ''' <summary>
    ''' Each call reads one settings key from the global connection and puts the result in the
    ''' manual or joint template box. The statement and invoice boxes are left untouched.
    ''' </summary>
    Private Sub fp_BringGSInvTemp()
        txtMIFile.Text = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_MANUALINV", "Manual Invoices\Manual Invoice.rpc", False, "", False)
        txtJointFile.Text = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_JOINTINV", "Joint Invoices\Joint Invoice.rpc", False, "", False)

    End Sub

    ''' <summary>
    ''' Returns to the client list. Under On Error Resume Next, a failing statement, such as a
    ''' missing selected status item, is skipped and the redirect is still attempted.
    ''' </summary>
    Private Sub fp_NavigateToHome()

        On Error Resume Next

        dt = Nothing

        ' Bring back a new table with the latest (possibly filtered) data
        Session.Remove("cProjectTableAjax")
        Session.Remove("cEmployeeTableAjax")
        ' Subtraction binds before &, so a stored row index of 5 is sent as rowIndex=4. The list
        ' page also receives the current page number and the trimmed status text.
        Response.Redirect("Client.aspx" & "?CurrentPageNo=" & ViewState("CurrentPageNo") & "&rowIndex=" & ViewState("RowIndexForSelection") - 1 & "&Status=" & cmbClientStatus.SelectedItem.Text.Trim)

    End Sub
    ''' <summary>
    ''' Closing discards nothing explicitly; unsaved edits are lost with the redirect.
    ''' </summary>
    Private Sub lnkClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkClose.Click
        fp_NavigateToHome()
    End Sub
    ''' <summary>
    ''' Deletes the current client only when no Project row references it. Otherwise it shows an
    ''' alert built from the custom labels. The Finally block calls fp_CancelCP on every path:
    ''' blocked, deleted or failed.
    ''' </summary>
    Private Sub fp_DeleteCP()
        'Purpose : Deletes the information about the Selected Client
        'Date    : 31/10/2007
        Dim iCheck As Short
        Dim iResult As Short = 0


        Try
            ' The id is trimmed and its single quotes doubled before it is embedded in the count
            ' query.
            iCheck = gf_ExecuteQueryScalar("SELECT Count(*) FROM Project WHERE ClientID = '" & Replace(Trim(Session("cClientID")), "'", "''") & "';", Session("cnGlobal"), "Double")
            If iCheck > 0 Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(Client_Edit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("Client_CustomLabel") & "','You cannot delete this " & Session("Client_CustomLabel") & ". There are " & Session("gs_Project_CusLabels_0") & "(s) associated with this " & Session("Client_CustomLabel") & ". You must delete the associated " & Session("gs_Project_CusLabels_0") & "(s) prior to deleting the " & Session("Client_CustomLabel") & " information.'); </script>")

            Else

                iResult = gf_DeleteRecord(Session("cClientID"), "ClientID", "Client", Session("gs_DataProvider"), CType(Session("cnGlobal"), OleDbConnection))
                Try
                    ' A logging failure is ignored, so it cannot stop the success message or the
                    ' cancel step.
                    WriteToEventLogFile(Session("gs_UserID").ToString, "Client", "Delete", Session("cClientID"))
                Catch ex As Exception

                End Try
                ' Only a result of 0 shows the success alert; other results produce no message.
                If iResult = 0 Then

                    Page.ClientScript.RegisterClientScriptBlock(GetType(Client_Edit), "Alert Message", "<script language=Javascript>" &
                    "BRINOMEXShowModalAlert('" & Session("Client_CustomLabel") & "','Data Deleted Successfully');" &
                    "</script>")

                End If
            End If

        Catch ex As Exception
        Finally
            iResult = Nothing
            iCheck = Nothing

            fp_CancelCP()

        End Try
    End Sub  'fp_DeleteCP
    ''' <summary>
    ''' Returns the toolbar to its idle state: Clone and its popup script are removed, New follows
    ''' the add-new permission, and Cancel is off. SetGridEditMode is then called, and any exception
    ''' is swallowed.
    ''' </summary>
    Sub fp_CancelCP()
        Try
            ' Prevent the the use of unsaved cloned data for delete
            lnkClone.Enabled = False
            lnkClone.Attributes.Remove("onclick")
            lnkNew.Enabled = Session("AllowAddNew_Client")
            lnkCancel.Enabled = False

            SetGridEditMode()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Reuses fp_ClickNew to blank the form and clears the stored client filter in fs_ClieWhere.
    ''' Unlike lnkNew_Click it does not call fp_HideShowControls, so button visibility stays as it
    ''' was before the click.
    ''' </summary>
    Private Sub lnkCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCancel.Click
        fp_ClickNew()
        LnkContact.Enabled = False
        lnkNew.Enabled = Session("AllowAddNew_Client")
        Session("fs_ClieWhere") = ""
        lnkCancel.Enabled = False
    End Sub
End Class
