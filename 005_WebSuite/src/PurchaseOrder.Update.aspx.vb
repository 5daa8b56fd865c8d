Imports System.Data.OleDb
Imports BQAccounting2017
Imports System.Web
Partial Class PurchaseOrder_PurchaseOrder
    Inherits BasePage
    ''' <summary>
    ''' Checks the closing date and that a PO number was entered, then updates the PurchaseOrder row
    ''' keyed by Session("POID"). When Session("PODETAILMODE") is "EDIT", it then checks and updates
    ''' one PurchaseOrderDetail row. Finally it logs the change and rebinds the grid at page 0. The
    ''' closing-date and blank-number checks register a modal alert before returning. A false result
    ''' from ff_RequiredFieldsExists returns from here with no further message. Any exception goes
    ''' to gp_LogExceptionHandler and is not rethrown.
    ''' </summary>
    Private Sub fp_Update()
        ' DESCRIPTION:  Get the Information from the Interface and call the Update String
        ' RETURNS    :  Nothing
        ' PARAMETERS :  Nothing
        ' NOTES      :  
        Dim sSQLcmd As String = String.Empty
        Dim sCMD As String = String.Empty
        Dim bRetVal As Boolean = True

        Try
            ' An equal date is also rejected: a PO dated on the closing date itself cannot be
            ' updated.
            If Session("ls_PODate") <= Session("gs_ClosingDate") Then
                ' ASP.NET registers only one startup script per type and key, so a second "Alert
                ' Message" script registered in the same request would be ignored.
                Me.Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", _
                             "<script language=Javascript> BRINOMEXShowModalAlert('" + _
                                 Me.Page.Title + "','" & _
                                 Session("PurchaseOrder_CustomLabel") & _
                             " date cannot be older than the closing date.'); </script>")
                Exit Sub
            End If

            '----------Removing white spaces of the text box ---------
            If Trim(If(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text)) = "" Then
                ' The number checked depends on the link button's text. Focus below follows the
                ' textboxes' visibility instead.
                Me.Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", _
                             "<script language=Javascript> BRINOMEXShowModalAlert('" + _
                                 Me.Page.Title + "','" & _
                                 Session("PurchaseOrder_CustomLabel") & _
                             " number cannot be left blank.'); </script>")
                If TxtBxAjxListPON.Visible Then
                    TxtBxAjxListPON.Focus()
                    Exit Sub
                Else
                    TxtPONOAjx.Focus()
                    Exit Sub
                End If
            End If

            'To assign PO no either from List of PO no textbox or PO no textbox
            Dim PONo As String = ""
            ' This choice uses visibility, whereas the blank check above uses the link button
            ' text.
            If TxtBxAjxListPON.Visible Then
                PONo = TxtBxAjxListPON.Text
            Else
                PONo = TxtPONOAjx.Text
            End If


            ' Index 3 is the custom ship-to, which has no ship-to ID. A literal "Skip it" is
            ' passed in place of that value, and "Skip It" is passed for the value the header
            ' never supplies.
            If cmbShipTo.SelectedIndex = 3 Then
                If Not ff_RequiredFieldsExists(TxtAjxVendor.Text, _
                                                PONo, _
                                                "Skip it", _
                                                "Skip It") Then Exit Sub
            Else
                If Not ff_RequiredFieldsExists(TxtAjxVendor.Text, _
                                                PONo, _
                                                txtShipToAjx.Text, _
                                                "Skip It") Then Exit Sub
            End If
            '----- Normal Update---For PO Header ----
            sSQLcmd = "UPDATE PurchaseOrder SET "
            ' JET takes #...# date literals and other providers take quoted strings. LastUpdated
            ' is the current time converted to UTC, passed with the extra True flag to MakeUSDATE.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                sSQLcmd = sSQLcmd & "PODate = #" & MakeUSDATE(ff_PODate) & "#, "
                ' DueDate is only written when the box is not blank, so clearing the box leaves
                ' the stored due date unchanged.
                If txtDueDate.Text.Trim <> "" Then sSQLcmd = sSQLcmd & "DueDate = #" & MakeUSDATE(txtDueDate.Text.Trim) & "#, "
                sSQLcmd = sSQLcmd & "LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#, "
            Else
                sSQLcmd = sSQLcmd & "PODate = '" & MakeUSDATE(ff_PODate) & "',"
                If txtDueDate.Text.Trim <> "" Then sSQLcmd = sSQLcmd & "DueDate = '" & MakeUSDATE(txtDueDate.Text.Trim) & "',"
                sSQLcmd = sSQLcmd & "LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "',"
            End If

            ' Only the ID column matching the ship-to type is written: 0 sets ClientID, 1 sets
            ' CliConID, 2 sets ProjectID, and 3 sets none. The other two columns keep whatever
            ' value they already had.
            If cmbShipTo.SelectedIndex = 0 Then
                sSQLcmd = sSQLcmd & "ClientID = '" & gf_CleanString(txtShipToAjx.Text) & "', "
            ElseIf cmbShipTo.SelectedIndex = 1 Then
                sSQLcmd = sSQLcmd & "CliConID = '" & gf_CleanString(txtShipToAjx.Text.Trim) & "', "
            ElseIf cmbShipTo.SelectedIndex = 2 Then
                sSQLcmd = sSQLcmd & "ProjectID = '" & gf_CleanString(txtShipToAjx.Text) & "', "
            ElseIf cmbShipTo.SelectedIndex = 3 Then
            End If
            ' The raw index is stored, for example '2' for a project. fp_GetShipToAdressTOField
            ' maps the same indexes.
            sSQLcmd = sSQLcmd & "ShipToType = '" & cmbShipTo.SelectedIndex & "', "
            sSQLcmd = sSQLcmd & "ShipToAddress = '" & gf_CleanString(txtShipAddress.Text) & "', "
            ' POMemo carries no trailing comma, so every clause added after it starts with ", ".
            sSQLcmd = sSQLcmd & "POMemo = '" & gf_CleanString(TxtMemmo.Text) & "' "
            ' IsInActive is written when the hidden field is 0, or when it is 1 and the box is
            ' unchecked. A hidden value of 1 with the box checked leaves the column untouched. A
            ' checked box writes 0 and an unchecked box writes -1.
            If Request.Form("HiddenInActivePO") = 1 And ChkIsActive.Checked = False Then
                sSQLcmd = sSQLcmd & ", IsInActive = '" & If(ChkIsActive.Checked = True, 0, -1) & "' "
            ElseIf Request.Form("HiddenInActivePO") = 0 Then
                sSQLcmd = sSQLcmd & ", IsInActive = '" & If(ChkIsActive.Checked = True, 0, -1) & "' "
            End If
            ' The helper's result is concatenated without quotes, so its returned text is used as
            ' the complete literal.
            Dim TermID As String = gf_GetBackendCompatibleGuidString(cmbPaymentTerm.SelectedValue.ToString)
            sSQLcmd += ", TermID = " + TermID + ""
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ' Calling ToString on a missing Session("POID") throws, which sends control to the
                ' outer Catch before any update runs.
                sSQLcmd = sSQLcmd & " WHERE POID={guid {" & Session("POID").ToString & "}};"
            Else
                sSQLcmd = sSQLcmd & " WHERE POID='{" & Session("POID").ToString & "}';"
            End If
            'execute query and display any resulting errors
            If gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQLcmd) > 0 Then
                ' The success alert appears only when at least one row was affected. Zero rows
                ' gives no message but processing continues.
                Alert.Show("Data updated successfully", "", True, "MID", Me.Page.Title)
            End If
            ' The session PO date is refreshed even when no row matched. Later closing-date
            ' checks, including the one in fp_Delete, use this value.
            Session("ls_PODate") = ff_PODate()


            '-------------For PODetail update------------------
            If Session("PODETAILMODE") = "EDIT" Then

                ' Same validation as the header, but here the "Skip It" placeholder stands where
                ' the PO number was passed before.
                If cmbShipTo.SelectedIndex = 3 Then
                    If Not ff_RequiredFieldsExists(TxtAjxVendor.Text, _
                                                  "Skip It", _
                                                  txtProjectIDajxForPoDet.Text, _
                                                  txtItemIDajxForPoDet.Text) Then Exit Sub
                Else
                    If Not ff_RequiredFieldsExists(TxtAjxVendor.Text, _
                                                    txtShipToAjx.Text, _
                                                    txtProjectIDajxForPoDet.Text, _
                                                    txtItemIDajxForPoDet.Text) Then Exit Sub
                End If

                sSQLcmd = "UPDATE PurchaseOrderDetail SET "
                sSQLcmd = sSQLcmd & "ProjectID = '" & gf_CleanString(txtProjectIDajxForPoDet.Text) & "', "
                sSQLcmd = sSQLcmd & "ItemID = '" & gf_CleanString(txtItemIDajxForPoDet.Text) & "', "
                sSQLcmd = sSQLcmd & "ItemType = '" & If(chkdServiceOrExp.Checked, 1, 0) & "', "
                sSQLcmd = sSQLcmd & "Description = '" & gf_CleanString(TxtDescription.Text) & "', "
                ' The detail's ClientID is taken from the selected project's own ClientID through
                ' a separate scalar query, not from the ship-to.
                sSQLcmd = sSQLcmd & "ClientID = '" & gf_ExecuteQueryScalar("SELECT ClientID FROM Project WHERE ProjectID='" + gf_CleanString(txtProjectIDajxForPoDet.Text) + "'", Session("cnGlobal")) & "', "
                ' Units and Rate are appended unquoted after conversion to US decimal format.
                sSQLcmd = sSQLcmd & "Units = " & gf_ConvertNumToUSDecimal(gf_CleanString(txtUnits.Text)) & ", "
                sSQLcmd = sSQLcmd & "Rate = " & gf_ConvertNumToUSDecimal(gf_CleanString(txtrate.Text)) & ", "
                sSQLcmd = sSQLcmd & "PODMemo = '" & gf_CleanString(TxtLineItemMemo.Text) & "' "
                ' The rate textbox is rewritten through US and then global decimal conversion for
                ' display. A blank rate is skipped, because CDec of an empty string would throw.
                If txtrate.Text <> "" Then
                    txtrate.Text = CDec(gf_ConvertUSNumToGlobalDecimal(gf_ConvertNumToUSDecimal(txtrate.Text)))
                End If

                If Session("gs_DataProvider").ToString().ToUpper() = "JET" Then
                    sSQLcmd = sSQLcmd & ",LastUpdated =#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
                Else
                    sSQLcmd = sSQLcmd & ",LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "' "
                End If

                ' The row to update is the selected grid item, whose cell 1 holds the PODetailID.
                ' Without a selection, the ID kept in ViewState is used.
                If Not GridPODetail Is Nothing AndAlso Not GridPODetail.SelectedItem Is Nothing Then
                    If UCase(Session("gs_DataProvider")) = "JET" Then
                        sSQLcmd = sSQLcmd & " WHERE PODetailID={guid {" & GridPODetail.SelectedItem.Cells(1).Text & "}};"
                    Else
                        sSQLcmd = sSQLcmd & " WHERE PODetailID='{" & GridPODetail.SelectedItem.Cells(1).Text & "}';"
                    End If
                Else
                    ' Appending "" turns a missing ViewState value into an empty string before
                    ' conversion.
                    Dim sPODetailID As String = gf_GetBackendCompatibleGuidString(Me.ViewState.Item("PODetailID") & "")
                    sSQLcmd = sSQLcmd & " WHERE PODetailID=" & sPODetailID & ";"
                End If

                'execute query and display any resulting errors
                If gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQLcmd) > 0 Then
                    Alert.Show("Data updated successfully.", "", False, "", Me.Page.Title)
                End If
                ' The ViewState ship-to marker is only refreshed on the detail-edit path.
                fp_GetShipToAdressTOField()
            End If
            ' A failure to write the event log is swallowed so that the grid rebind below still
            ' runs.
            Try
                WriteToEventLogFile(Session("gs_UserID").ToString, "Purchase Order", "Modify", If(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text))
            Catch ex As Exception

            End Try

            ' The grid always returns to page 0 after an update, and POIDGD is cleared.
            fp_BindGrid(0)
            Session("POIDGD") = ""

        Catch Excep As Exception                        'trap errors
            gp_LogExceptionHandler(Excep, False, "")

        Finally
            sSQLcmd = Nothing
            sCMD = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Maps the ship-to index, using the same scheme stored in ShipToType, to a text marker in
    ''' ViewState("ShipToAdressTO"). For example, 2 becomes "PROJECT".
    ''' </summary>
    Private Sub fp_GetShipToAdressTOField()

        Select Case cmbShipTo.SelectedIndex
            Case 0
                ViewState.Item("ShipToAdressTO") = "CLIENT"

            Case 1
                ViewState.Item("ShipToAdressTO") = "CLICONTACT"

            Case 2
                ViewState.Item("ShipToAdressTO") = "PROJECT"

            Case 3
                ViewState.Item("ShipToAdressTO") = "CUSTOM"

            Case Else
                ' This branch covers -1 (nothing selected) and any index above 3.
                ViewState.Item("ShipToAdressTO") = ""
        End Select

    End Sub

    ''' <summary>
    ''' Row 0 is selected before fp_ProcessSessionVariables runs, and detail mode is set to EDIT, so
    ''' the next fp_Update also updates a detail row.
    ''' </summary>
    Public Sub fp_GetFirstRowOfGridPOdetail()

        GridPODetail.SelectedIndex = 0
        fp_ProcessSessionVariables()
        Session.Item("PODETAILMODE") = "EDIT"

    End Sub

    ''' <summary>
    ''' Does not delete anything itself. It composes the confirmation text in msg, selects row 0,
    ''' sets ViewState("DeleteWholePO") and calls fp_AttachMsgOnDelete(True). The rows are removed
    ''' by fp_Delete, whose whole-PO branch is entered because of that flag. The two branches differ
    ''' only in the wording of the message.
    ''' </summary>
    Private Sub fp_DeletePO()
        ' DESCRIPTION: This sub-routine does the actual work of deleting PO that is selected by user.
        ' RETURNS    : Nothing 
        ' PARAMETERS : Nothing
        ' NOTES      : 
        If If(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text) = "" Then Exit Sub

        '------Start--To add msg if there are items in PO------For BT-343
        If (fp_ChkReceivedItemsForPOifany()) Then

            ' The longer wording is used when any detail row has received items.
            msg = "The " & Session("PurchaseOrder_CustomLabel") & " you are trying to delete "
            msg = msg & "has items received against it. Are you sure "
            msg = msg + ("you want to delete this " & Session("PurchaseOrder_CustomLabel") & " and ")
            msg = msg & "the history of items received against it?"
            GridPODetail.SelectedIndex = 0
            ViewState.Item("DeleteWholePO") = True
            fp_AttachMsgOnDelete(True)
        Else
            msg = "Are you sure you want to delete this " & Session("PurchaseOrder_CustomLabel") & "?"
            GridPODetail.SelectedIndex = 0
            ViewState.Item("DeleteWholePO") = True
            fp_AttachMsgOnDelete(True)
        End If
        '------End--To add msg if there are items in PO------For BT-343
    End Sub
    ''' <summary>
    ''' Checks each bound grid row, using the detail ID in cell 1, and returns True at the first row
    ''' with a positive received count. If the check throws, it returns True, so the warning about
    ''' received items is shown.
    ''' </summary>
    Private Function fp_ChkReceivedItemsForPOifany() As Boolean

        Try

            For Each itm In GridPODetail.Items
                If fp_chkIfItemsReceived(itm.Cells(1).Text.Trim) > 0 Then
                    Return True
                End If
            Next

            Return False

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return True
        End Try
    End Function
    Protected Sub lnkDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkDelete.Click
        fp_DeletePO()
    End Sub
    Private Sub fp_Delete()
        ' DESCRIPTION:This sub-routine does the actual work of deleting PO that is selected by user.
        'RETURNS    :  Nothing
        ' PARAMETERS :  Nothing
        ' NOTES      :  Deletes PODetail etc
        Dim sSQLcmd As String = String.Empty
        ' Declared as Short, but nothing in this method assigns it.
        Dim iRecsAffected As Short = 0
        Dim FileLink As String = Nothing
        Dim PONumberDeletd As String

        ' Or evaluates both sides. The method stops when the grid has no rows or the PO number is
        ' blank.
        If GridPODetail.Items.Count = 0 Or _
(If(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text) = "") Then
            Exit Sub
        End If

        ' The "select a record" prompt is skipped when a whole-PO delete was requested, even if no
        ' row is selected.
        If GridPODetail.SelectedIndex = -1 And Me.ViewState.Item("DeleteWholePO") <> True Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", _
                         "<script language=Javascript> BRINOMEXShowModalAlert('" + _
                             Me.Page.Title + "','" + _
                               "Select a Record to delete" + "'); </script>")
            Exit Sub
        End If

        ' Despite the variable's name, it holds the POID found by PO number, and that POID keys
        ' every later step.
        PONumberDeletd = gf_ExecuteQueryScalar("SELECT POID FROM PurchaseOrder WHERE PONumber='" & _
        gf_CleanString(If(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text)) & "'", Session("cnGlobal"))

        Dim iLinkedFiles As Integer
        ' The whole PO is deleted when the grid holds a single row or a whole-PO delete was
        ' flagged. Otherwise only the selected detail row is removed.
        If GridPODetail.Items.Count = 1 Or Me.ViewState.Item("DeleteWholePO") = True Then
            If Session("ls_PODate") <= Session("gs_ClosingDate") Then
                Me.Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", _
                             "<script language=Javascript> BRINOMEXShowModalAlert('" + _
                                 Me.Page.Title + "','" & _
                                 Session("PurchaseOrder_CustomLabel") & _
                             " with date prior to closing date cannot be deleted.'); </script>")
                Exit Sub
            End If

            ' Whole-PO deletion requires the delete permission. Single-row deletion below checks
            ' the update permission instead.
            If Session("giPurchaseOrder_AllowDelete") = False Then
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", _
                             "<script language=Javascript> BRINOMEXShowModalAlert('" + _
                                 Me.Page.Title + "','" + _
                                 "unable to delete " & Session("PurchaseOrder_CustomLabel") & " due to security reasons'); </script>")
                Exit Sub
            End If


            sSQLcmd = "DELETE FROM PurchaseOrder "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                sSQLcmd = sSQLcmd & "WHERE POID={guid {" & PONumberDeletd & "}};"
            Else
                sSQLcmd = sSQLcmd & "WHERE POID='{" & PONumberDeletd & "}';"
                ' For non-JET providers, the detail rows are deleted through fp_DeletePODetail
                ' before the header DELETE runs. On JET, only the header statement is issued here.
                fp_DeletePODetail(PONumberDeletd, Me.ViewState.Item("DeleteWholePO"))
            End If

            ' The number of affected rows is not checked.
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQLcmd)


            Me.ViewState.Item("PONumberDeletd") = PONumberDeletd
            ' The linked-file count comes back through iLinkedFiles. When it is positive, a
            ' confirmation is shown that uses the hidden field "hid_f".
            gf_GetLinkFilesCount(FileAttachmentEntryType.Purchase_Order, PONumberDeletd, iLinkedFiles)
            If iLinkedFiles > 0 Then


                BQJavaScriptGlobalLib.Confirm("There are one or more files linked.\nThe links to the file(s) will be removed. ", _
                      "hid_f", Session("PurchaseOrder_CustomLabel"), "Ok", "Cancel", "false")
            End If

            ' History, event log and workflow removal share one Try with an empty Catch, so a
            ' failure in an earlier call skips the later ones silently.
            Try
                gp_ChangeIDHistoryAddRecord(ChangeIDHistTypeEnum.Lost, "PurchaseOrder", PONumberDeletd, PONumberDeletd, Session("gs_UserID").ToString)

                WriteToEventLogFile(Session("gs_UserID").ToString, "Purchase Order", "Delete", If(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text))

                gf_DeleteFromWorkFlow(PONumberDeletd, True, Nothing, gEnumEntryType.PurchaseOrder)
            Catch ex As Exception
            End Try
            ' When ff_GetPreviousPONOs is not True, the page switches to new-PO mode. Exit Sub
            ' then skips the reset of DeleteWholePO at the end.
            If Not ff_GetPreviousPONOs() = True Then
                TxtPONOAjx.Enabled = True
                TxtPONOAjx.Visible = True
                TxtBxAjxListPON.Visible = False
                Session("OprsnMode") = "new"
                fp_NewMode()
                Exit Sub
            Else
                GridPODetail.SelectedIndex = -1
            End If
        Else
            ' Deleting a single detail row requires update permission. The grid is rebound on its
            ' current page and the detail form is reset.
            If Session("giPurchaseOrder_AllowUpdate") Then
                fp_DeletePODetail()
                fp_BindGrid(GridPODetail.CurrentPageIndex)
                fp_PODetailsNewMode()
                GridPODetail.SelectedIndex = -1
            End If
        End If

        ' The flag is cleared so that a later delete prompts for a selected row again.
        Me.ViewState.Item("DeleteWholePO") = False
    End Sub
End Class
