' Sets up and backs the client page's General and Account tabs. It applies custom captions held in
' Session, enables the save and update links from the client mode and permission flags, and
' attaches client-side script for input cleaning, masks, lookup lists and inactivation confirms.
' It also copies the account total labels into Session, saves the chosen date-range filter as a
' user setting and prints the account report for the client. Session is the shared state
' throughout: it supplies the labels, permissions and the connection, and it receives the masks,
' totals and filter.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Threading.Thread
Imports System.Web.HttpContext
Imports System.Drawing
Imports System.Web.UI
Partial Public Class Client_Edit
    Inherits BasePage

#Region "fill General tab"

    ''' <summary>
    ''' Each caption is replaced only when its Session value is non-empty, so otherwise the markup
    ''' default stays. Appending "" turns a missing (Nothing) entry into an empty string. Only
    ''' labels 2, 6, 7 and 10 are trimmed, so a whitespace-only value is ignored for those but
    ''' applied for the rest.
    ''' </summary>
    Private Sub fp_DisplayCustomLabelsClientGeneral()

        ' Any failure while relabeling is swallowed so the page still renders with default
        ' captions.
        Try

            If Session("Client_CustomLabel") & "" <> "" Then
                lblClient.Text = Session("Client_CustomLabel") & " ID:"
            End If

            If Session("CompanyCustomLabel") & "" <> "" Then
                lblClientCompany.Text = Session("CompanyCustomLabel") & ":"
            End If

            If Session("Client_CustomLabel") & "" <> "" Then
                Label17.Text = Session("Client_CustomLabel") & " Manager:"
            End If

            If Session("Client_CustomLabel") & "" <> "" Then
                Label6.Text = Session("Client_CustomLabel") & " Since:"
            End If

            If Session("gs_Project_CusLabels_0") & "" <> "" Then
                ' For example, a project label of "Projects" gives the caption "Auto Add New
                ' Projects".
                chkAutoAdd.Text = "Auto Add New " & Session("gs_Project_CusLabels_0")
            End If

            If Session("Client_CustomLabel_1") & "" <> "" Then
                lblClientOther1.Text = Session("Client_CustomLabel_1") & ":"
            End If

            If Trim(Session("Client_CustomLabel_2") & "") <> "" Then
                lblClientOther2.Text = Session("Client_CustomLabel_2") & ":"
            End If

            If Trim(Session("Client_CustomLabel_6") & "") <> "" Then
                lblClientState.Text = Session("Client_CustomLabel_6") & ":"
            End If

            If Trim(Session("Client_CustomLabel_7") & "") <> "" Then
                lblClientZip.Text = Session("Client_CustomLabel_7") & ":"
            End If

            If Trim(Session("Client_CustomLabel_10") & "") <> "" Then
                lblClientFedID.Text = Session("Client_CustomLabel_10") & ":"
            End If

            If Session("Client_CustomLabel") & "" <> "" Then
                lnkClone.ToolTip = "Clone Current " & Session("Client_CustomLabel")
            End If

        Catch
            ' dont let this affect the page
        End Try
    End Sub


    ''' <summary>
    ''' In Edit mode only Update can be active, and only if the update permission allows it. In New
    ''' mode only Save can be active, under the add permission. Any other or missing mode leaves the
    ''' links as they are.
    ''' </summary>
    Private Sub fp_HideShowControlsClientGeneral()

        Try


            If Session("ClientMode") & "" = "Edit" Or Session("ClientMode") & "" = "New" Then
                If Session("ClientMode") & "" = "Edit" Then
                    lnkSave.Enabled = False
                    ' The Session flag is converted to Boolean; a missing entry converts to False,
                    ' so the link is disabled.
                    lnkUpdate.Enabled = Session("AllowUpdate_Client")
                Else
                    lnkSave.Enabled = Session("AllowAddNew_Client")
                    lnkUpdate.Enabled = False
                End If

                ' The journal link follows the notes permission in both Edit and New mode.
                lnkViewjournal.Enabled = Session("AllowAcsessClientNotes")

            End If

        Catch
            ' dont let this affect the page

        End Try

    End Sub

    ''' <summary>
    ''' Wires client-side behaviour onto the tab's controls. The count of active projects decides
    ''' how Update asks before inactivating linked projects.
    ''' </summary>
    Private Sub fp_ControlAttributesClientGeneral()

        Dim sCmd As String
        Dim i As Integer

        'checks for projects
        sCmd = "SELECT COUNT(ProjectID) FROM Project where ( ProjectStatus <> 'InActive') AND  ClientID='" & Replace(Session("cClientID") & "", "'", "''") & "';"
        ' Counts this client's projects whose status is not 'InActive'. Single quotes in the
        ' client ID are doubled so it stays a SQL literal, and the scalar is requested as Double
        ' and stored in an Integer.
        i = gf_ExecuteQueryScalar(sCmd, Session("cnGlobal"), "Double")

        ' With 3 active projects, Update always asks when the status combo is at index 1. With 0
        ' projects but Auto Add checked, it asks only if a project code was also typed. Otherwise
        ' there is no prompt.
        If i > 0 Or chkAutoAdd.Checked Then
            ' Any earlier onclick is cleared before one of the two variants is attached.
            lnkUpdate.Attributes.Remove("onclick")

            'TkT-21 Warning Update to all Linked (gsCustLabels_Projects)
            If i > 0 Then

                ' The confirm result goes into Hidden1 for the server to read. The custom labels
                ' are JavaScript-encoded so quotes in them cannot break the script.
                lnkUpdate.Attributes.Add("onclick", "javascript:if (document.getElementById('cmbClientStatus').selectedIndex==1)document.getElementById('Hidden1').value=confirm('Click OK To Inactivate The " & HttpUtility.JavaScriptStringEncode(Session("gs_Project_CusLabels_0") & "") & "(s) Linked To This " & HttpUtility.JavaScriptStringEncode(Session("Client_CustomLabel") & "") & "');")
            Else
                lnkUpdate.Attributes.Add("onclick", "javascript:if ((document.getElementById('cmbClientStatus').selectedIndex==1) && (document.getElementById('txtProjCode').value!=''))document.getElementById('Hidden1').value=confirm('Click OK To Inactivate The " & HttpUtility.JavaScriptStringEncode(Session("gs_Project_CusLabels_0") & "") & "(s) Linked To This " & HttpUtility.JavaScriptStringEncode(Session("Client_CustomLabel") & "") & "');")
            End If
        Else
            lnkUpdate.Attributes.Remove("onclick")
        End If
        If chkAutoAdd.Checked = True Then
            ' Save uses the no-project condition but writes its answer to Hidden2, keeping it
            ' apart from Update's Hidden1.
            lnkSave.Attributes.Add("onclick", "javascript:if ((document.getElementById('cmbClientStatus').selectedIndex==1) && (document.getElementById('txtProjCode').value!=''))document.getElementById('Hidden2').value=confirm('Click OK To Inactivate The " & HttpUtility.JavaScriptStringEncode(Session("gs_Project_CusLabels_0") & "") & "(s) Linked To This " & HttpUtility.JavaScriptStringEncode(Session("Client_CustomLabel") & "") & "');")
        Else
            lnkSave.Attributes.Remove("onclick")
        End If

        'Client Detail - Phone, Main Contact Fax.

        Session("ClientDetPhonFrmt") = gf_chkMask("Client", "Phone")
        ' The phone mask is kept in Session. When gf_SetMaskAttributes returns False, the keypress
        ' filter checkPhoneFax is attached instead; fax, Fed ID and zip follow the same pattern.
        If gf_SetMaskAttributes(txtCliPhone, Session("ClientDetPhonFrmt")) = False Then
            txtCliPhone.Attributes.Add("onkeypress", "javascript:return checkPhoneFax(event)")
        End If

        Session("ClientMainFaxFrmt") = gf_chkMask("Client", "Main Contact Fax")
        If gf_SetMaskAttributes(txtCliFax, Session("ClientMainFaxFrmt")) = False Then
            txtCliFax.Attributes.Add("onkeypress", "javascript:return checkPhoneFax(event)")
        End If

        Session("ClientFedIdFrmt") = gf_chkMask("Client", "FedID")
        If gf_SetMaskAttributes(txtCliFedId, Session("ClientFedIdFrmt")) = False Then
            txtCliFedId.Attributes.Add("onkeypress", "javascript:return checkPhoneFax(event)")
        End If

        Session("ClientZipFrmt") = gf_chkMask("Client", "Zip")
        If gf_SetMaskAttributes(txtCliZip, Session("ClientZipFrmt")) = False Then
            txtCliZip.Attributes.Add("onkeypress", "javascript:return checkPhoneFax(event)")
        End If
        'End of Client Detail

        txtCliID.Attributes.Add("onblur", "javascript:CleanString(this)")

        'Allow Alphabetic keys with diacritics
        txtCliID.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event)")


        'accountinfo functions
        txtCliSt.Attributes.Add("onblur", "javascript:CleanString(this)")
        ' Free-text fields are cleaned on blur, and the memo uses its own cleaner.
        txtStreet2.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtCliCity.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtCliState.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtCliCountry.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtOther1.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtOther2.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtCliMemo.Attributes.Add("onblur", "javascript:CleanStringMemoNotes(this)")
        txtProjCode.Attributes.Add("onblur", "javascript:CleanString(this)")

        'Allow Alphabetic keys with diacritics
        txtProjCode.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event)")
        txtProjPhase.Attributes.Add("onblur", "javascript:CleanString(this)")

        'If blur exists then validating with error message then completly control not able 
        'to select even visible and image click is not working
        txtCliWeb.Attributes.Add("ondblclick", "javascript:ValidateUrl(this,true)")
        txtCliEmail.Attributes.Add("ondblclick", "javascript:validateEmail(this,true)")
        txtCliEmail.Attributes.Add("onblur", "javascript:validateEmail(this,true,false)")
        txtCliWeb.Attributes.Add("onblur", "javascript:ValidateUrl(this,false)")

        ' Keypress on the email and web fields goes to script that can open the mail client or the
        ' URL.
        txtCliEmail.Attributes.Add("onkeypress", "javascript:return OpenDefaultEmailClient(this,event)")


        txtCliWeb.Attributes.Add("onkeypress", "javascript:return OpenURL(this,event)")


        ' Hover cursors mark the email and web fields as clickable.
        txtCliWeb.Attributes.Add("onmouseover", "this.style.cursor='hand'")
        txtCliEmail.Attributes.Add("onmouseover", "this.style.cursor='hand'")
        txtCliWeb.Attributes.Add("onmouseout", "this.style.cursor='default'")
        txtCliEmail.Attributes.Add("onmouseout", "this.style.cursor='default'")

        're-add the key up to the project name
        'Added to display the list for project and Account Manager
        txtcProjectID.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/Proj_Engine.aspx?','cProjectTableAjax',false);")
        ' Browser autocomplete is switched off so its suggestions do not cover the page's own
        ' match list.
        txtcProjectID.Attributes.Add("autocomplete", "off")
        txtcProjectID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtcProjectID');")
        ' On keyup, text containing '[' is cleared and the employee lookup is queried.
        ' hdnClientViewFocus is set to 2 to record which field was active.
        txtcClientManager.Attributes.Add("onkeyup", "javascript:skipWarning='true';if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/Proj_Engine.aspx?','cEmployeeTableAjax',false);document.getElementById('hdnClientViewFocus').value=2;")
        txtcClientManager.Attributes.Add("autocomplete", "off")
        txtcClientManager.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtcClientManager');")
        ' Same lookup pattern against the group table, with focus marker 5.
        txtClientDefaultGroup.Attributes.Add("onkeyup", "javascript:skipWarning='true';if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/Proj_Engine.aspx?','ClientGroupDataTable',false);document.getElementById('hdnClientViewFocus').value=5;")
        txtClientDefaultGroup.Attributes.Add("autocomplete", "off")
        txtClientDefaultGroup.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtClientDefaultGroup');")
        ' Opens the full group list for the default-group box.
        imgLstDefaultGroup.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=10&ReqObj=0&reqtextbxName=txtClientDefaultGroup&flts=True','divFullList','txtClientDefaultGroup');")

        txtMsgOnInvoice.Attributes.Add("onblur", "javascript:CleanString(this)")

        'fix the full-list link with #954

        'GET ALL PROJECT
        If chkFilters.Checked = True Then
            ' The flts value in the full-list links follows chkFilters. The project link also
            ' carries the skip-employee-control setting from Session.
            ImgListCliProj.Attributes.Add("onclick", "javascript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=txtcProjectID&flts=True&SkipEmployeeControl=" & Session("giClient_SkipEmployeeControl") & "','divFullList','txtcProjectID');")
            imgListCli.Attributes.Add("onclick", "javascript:GetFullList('txtBx=2&ReqObj=1&reqtextbxName=txtcClientManager&flts=True','divFullList','txtcClientManager');")
        Else
            ImgListCliProj.Attributes.Add("onclick", "javascript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=txtcProjectID&flts=False&SkipEmployeeControl=" & Session("giClient_SkipEmployeeControl") & "','divFullList','txtcProjectID');")
            imgListCli.Attributes.Add("onclick", "javascript:GetFullList('txtBx=2&ReqObj=1&reqtextbxName=txtcClientManager&flts=False','divFullList','txtcClientManager');")
        End If
    End Sub

    ''' <summary>
    ''' Stores each account total label's text in Session under a key equal to the control name. Any
    ''' error is ignored, so later keys may be left unset.
    ''' </summary>
    Private Sub fp_CopySessionVariables()
        Try
            Session("lblNetLaborCost") = lblNetLaborCost.Text
            Session("lblExtraLaborCost") = lblExtraLaborCost.Text
            Session("lblTotLbrCostAmt") = lblTotLbrCostAmt.Text

            Session("lblNetLaborBillAmt") = lblNetLaborBillAmt.Text
            Session("lblExtraLaborAmt") = lblExtraLaborAmt.Text
            Session("lblTotLbrBillAmt") = lblTotLbrBillAmt.Text

            Session("lblNonReimbExpCost") = lblNonReimbExpCost.Text
            Session("lblReimbExpCost") = lblReimbExpCost.Text
            Session("lblTotExpCostAmt") = lblTotExpCostAmt.Text
            Session("lblTotalCost") = lblTotalCost.Text

            Session("lblTotExpBillAmt") = lblTotExpBillAmt.Text

            Session("lblTotAmtBillable") = lblTotAmtBillable.Text
            Session("lblTotAmtBilled") = lblTotAmtBilled.Text

            Session("lblaHours") = lblaHours.Text
            Session("lblTEHours") = lblTEHours.Text
            Session("lblTotAmtPaid") = lblTotAmtPaid.Text
            Session("lblRetainerPaid") = lblRetainerPaid.Text
            Session("lblTotalAmtOwed") = lblTotalAmtOwed.Text
            Session("lblRetainerAvail") = lblRetainerAvail.Text
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Recalculates the totals, sets PanelToShow to 4 and saves the date-range choice. Any error is
    ''' swallowed, so the stored filter may stay unchanged.
    ''' </summary>
    Private Sub fp_Refresh()
        Try
            fp_CalcClientTotals()
            PanelToShow.Value = 4
            Dim strDateRangeText As String = ""
            ' A custom range is stored as "Custom|<from>|<to>" from the two date boxes, while a
            ' named range stores only its text.
            If ddDateRange.SelectedItem.Text.Equals("Custom") Then
                strDateRangeText = ddDateRange.SelectedItem.Text & "|" & txtDateFrom.Text & "|" & txtDateTo.Text
            Else
                strDateRangeText = ddDateRange.SelectedItem.Text
            End If
            ' The filter is saved per user under LAST_FILTER_CLIENT_ACCOUNT and mirrored in
            ' Session.
            gf_WriteSettings(Session("cnGlobal"), "LAST_FILTER_CLIENT_ACCOUNT", strDateRangeText, True, Session("gs_UserID").ToString(), False)
            Session("LAST_FILTER_CLIENT_ACCOUNT") = strDateRangeText
        Catch ex As Exception
        End Try
    End Sub
    Private Sub lnkRefresh_Click(sender As Object, e As EventArgs) Handles lnkRefresh.Click
        fp_Refresh()
    End Sub
    ''' <summary>
    ''' Builds the report path, passes the date range as two quoted parameters and limits the
    ''' records to the client on screen.
    ''' </summary>
    Private Sub fp_PrintAccountTabReport()

        Dim lsReportName As String
        Dim iColCnt As Short
        Dim SubTitles(1) As String
        Dim SubText(1) As String
        iColCnt = 0
        Dim sFilterString As String = ""
        lsReportName = ""

        Try
            lsReportName = Session("ReportsPath") & "Client\Client Account Tab.rpt"

            SubTitles(0) = "DateFrom"
            ' Wraps the text in double quotes and doubles any embedded quote, so a"b becomes
            ' "a""b".
            SubText(0) = Chr(34) & Replace(txtDateFrom.Text & "", Chr(34), Chr(34) & Chr(34)) & Chr(34)
            SubTitles(1) = "DateTo"
            SubText(1) = Chr(34) & Replace(txtDateTo.Text & "", Chr(34), Chr(34) & Chr(34)) & Chr(34)

            ' Two parameters are passed, so iColCnt is 2.
            iColCnt = SubTitles.Length

            ' The selection formula matches the trimmed client ID with its single quotes doubled.
            sFilterString = "({Client.ClientID} = '" & Replace(txtCliID.Text.Trim & "", "'", "''") & "')"

            gp_PrintReportNET("PV", lsReportName, sFilterString, iColCnt, SubTitles, SubText, "", True, "", False, Nothing, "", False, False, "", Nothing, "", "", "")

        Catch ex As Exception
            ' Report errors are logged rather than silently dropped.
            gp_LogExceptionHandler(ex, False, "")
        Finally
        End Try

    End Sub


#End Region

End Class
