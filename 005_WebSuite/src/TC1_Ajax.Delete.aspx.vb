' The page class holds the routine that deletes the time entries checked in the grid and the
' routine that applies per-user rights to the page's controls. fp_DeleteTE walks the checked grid
' rows and loads each entry through a TimeEntry object. It deletes an entry only if it passes a
' chain of closing-date, billing, approval, vendor-bill, ownership, AP-link and permission checks.
' Every row that is skipped sets one shared flag, and that flag decides which client-side message
' is registered; the form fields are then cleared and the grid reloaded. setSecurity reads Session
' and ViewState flags to enable, hide or style controls, and ends the response when the module may
' not be used.
Imports System.Data.OleDb
Imports System.Web.Services
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Grid columns are read by position: cell 0 holds the chkSelected checkbox, cell 2 the TEID,
    ''' cell 3 the entry date and cell 4 the owning user ID, so reordering grid columns breaks every
    ''' check below.
    ''' </summary>
    Private Sub fp_DeleteTE()
        '---------------------------------------------------------
        ' Purpose: Deletes a record.
        '---------------------------------------------------------
        Dim ilCounter As Int16
        ' Starts with the form's date text, but each selected row overwrites it with that row's
        ' entry date before any comparison uses it.
        Dim lsDate As String
        ' Set to True by every branch that skips a row and never set back to False, so one skipped
        ' row among many deletions still produces the warning alert.
        Dim llCheckStatus As Boolean
        Dim lsMessage As String

        lsMessage = String.Empty
        ' The \n here are literal backslash-n pairs in VB; they only become line breaks after this
        ' text is placed inside the JavaScript string literal of the alert.
        lsMessage = "Some of the time entries were not deleted due to the following reason(s):" & "\n\n"
        lsMessage += "1. They were linked to " & Session("VNDRCustonLabel") & " bill(s) or\n"
        lsMessage += "2. They were Billed/Approved or" & "\n"
        lsMessage += "3. May have time entry date prior to the closing date or" & "\n"
        lsMessage += "4. May have DCAA restriction or" & "\n"
        lsMessage += "5. Do not have proper permission to delete or" & "\n"
        lsMessage += "6. Your security settings restrict you from deleting an expense record(s) " & "\n"
        lsMessage += "whose entry date falls before and after the specified date range as set in Global Settings."
        llCheckStatus = False
        'Creating a Connection with TE Cls

        Dim lclsTE As BQWS_TimeEntry.TimeEntry
        ' The provider name is compared case-insensitively; any value other than JET opens the
        ' TimeEntry object in SQL mode.
        If Session("gs_DataProvider").ToString().ToUpper() = "JET" Then
            lclsTE = New BQWS_TimeEntry.TimeEntry(Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            lclsTE = New BQWS_TimeEntry.TimeEntry(Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
        End If
        lsDate = ""
        lsDate = txtTEDate.Text.Trim

        ' Only the rows rendered on the grid's current page are visited, so checked entries on
        ' other pages are neither deleted nor reported.
        For ilCounter = 0 To gridTE.Items.Count - 1

            If CType(gridTE.Items(ilCounter).Cells(0).FindControl("chkSelected"), CheckBox).Checked = True Then

                lsDate = gridTE.Items(ilCounter).Cells(3).Text.Trim 'Entry Date
                ' The TEID is kept in txtTEID, and each later lookup, delete and history call
                ' reads it back from there.
                txtTEID.Text = gridTE.Items(ilCounter).Cells(2).Text.Trim 'TEID
                '------------------------
                'Get the TE Details
                '------------------------
                lclsTE.GetTimeEntryDetails(txtTEID.Text.Trim)
                ' An empty closing date turns this check off; otherwise the test is <=, so an
                ' entry dated on the closing day itself is also kept.
                If Session("gs_ClosingDate").ToString().Trim() <> "" AndAlso CDate(lsDate) <= CDate(Session("gs_ClosingDate")) Then
                    llCheckStatus = True
                ElseIf lclsTE.BillStatus <> "" AndAlso (lclsTE.BillStatus = "P" Or lclsTE.BillStatus = "B") AndAlso Session("gi_TEAllowBilledEdit") = False Then
                    llCheckStatus = True
                ElseIf lclsTE.IsApproved = -1 AndAlso lclsTE.BillStatus <> "" AndAlso ((Not (lclsTE.BillStatus = "P")) And (Not (lclsTE.BillStatus = "B"))) AndAlso Session("gi_TEAllowPostedEdit") = False Then
                    llCheckStatus = True
                Else
                    ' Reaching here means the closing-date, billed and posted checks all passed;
                    ' the remaining checks read the database and session rights.
                    Dim lsVNDRBILLID As String = ""
                    Dim lsSQL As String
                    Dim lgTEID As Guid
                    Dim lsTEIDValue As String = ""
                    lsVNDRBILLID = ""
                    'Only a well-formed TEID goes into the query
                    If Guid.TryParse(txtTEID.Text, lgTEID) Then lsTEIDValue = lgTEID.ToString()
                    ''Get VNDRBILLID for this Sequence No.
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        ' The SQL form quotes the braced GUID; the Access form uses Jet's
                        ' {guid {...}} literal.
                        lsSQL = "SELECT VendorBillID FROM TimeEntry WHERE TEID =  '{" & lsTEIDValue & "}'  "
                    Else
                        ' This Jet guid literal is also used for any provider value other than
                        ' SQL.
                        lsSQL = "SELECT VendorBillID FROM TimeEntry WHERE TEID = {guid {" & lsTEIDValue & "}}  "
                    End If
                    ' A non-empty VendorBillID means the entry is tied to a vendor bill and is
                    ' kept. If txtTEID did not parse as a GUID, the query carries empty braces.
                    lsVNDRBILLID = gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))
                    If lsVNDRBILLID <> "" Then
                        llCheckStatus = True
                    ElseIf (ViewState("DCAA_Compliant") = True Or Session("giTE_SelfEditingOnly") = True) AndAlso Session("gs_UserID") <> gridTE.Items(ilCounter).Cells(4).Text.Trim Then
                        llCheckStatus = True
                    ElseIf gf_TEELLinkedToAP(txtTEID.Text.Trim, "") = True Then
                        llCheckStatus = True
                    Else
                        ' Approved and NotApproved are treated as already submitted, and they need
                        ' the submitted-edit right before the delete permission is even checked.
                        If lclsTE.ApprovalStatus = BQWS_TimeEntry.TimeEntryApprovalStatus.Approved OrElse lclsTE.ApprovalStatus = BQWS_TimeEntry.TimeEntryApprovalStatus.NotApproved Then

                            If Session("giAllowEditSubmittedTE") = False Then
                                llCheckStatus = True
                                ' Jumps to the next row, so no later check or the delete runs for
                                ' this entry; the flag is already set.
                                Continue For
                            End If
                        End If
                        ' This is the plain delete right, checked per row even though setSecurity
                        ' also disables lnkDelete when the right is off.
                        If Session("giTEAllowDelete") = False Then
                            llCheckStatus = True
                        ElseIf CType(gridTE.Items(ilCounter).FindControl("hdnTransactionID"), HiddenField).Value <> "" Then
                            llCheckStatus = True
                        Else
                            ' The record is deleted first, then its workflow entries are removed,
                            ' then an ID-history row is added with the same TEID given as both old
                            ' and new value.
                            lclsTE.DeleteTimeEntry(txtTEID.Text)
                            gf_DeleteFromWorkFlow(txtTEID.Text, True, Nothing, enTables.TimeEntries)
                            'Change ID History.
                            gp_ChangeIDHistoryAddRecord(1, "TimeEntry", txtTEID.Text.Trim(), txtTEID.Text.Trim(), Session("gs_UserID"))
                        End If
                    End If
                End If
            End If
        Next ilCounter
        ' ReturnMessage comes from whatever the TimeEntry object last did across all rows, so it
        ' reflects the last entry processed, not each one.
        If llCheckStatus = True Then
            ' The alert and confirmation use different script keys, and only one of them is
            ' registered on each call.
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & lclsTE.ReturnMessage & "\n" & lsMessage & "') </script>")
        Else
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('" & lclsTE.ReturnMessage & "','MID'); </script>")
        End If

        ' View-by indexes 0 and 2 also clear the project name; any other index clears only
        ' txtEmpProj2.
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            txtProjectName.Text = String.Empty
            txtEmpProj2.Text = String.Empty
        Else
            txtEmpProj2.Text = String.Empty
        End If
        txtTEBillRate.Text = String.Empty
        txtTECostRate.Text = String.Empty
        txtTEDescription.Text = String.Empty
        txtTEMemo.Text = String.Empty
        txtTETax1.Text = String.Empty
        txtTETax2.Text = String.Empty
        txtTETax3.Text = String.Empty
        txtActivity.Text = String.Empty
        ' Reloads the page index the user was on, so the deleted rows disappear and the kept rows
        ' stay on screen.
        fp_Refresh(gridTE.CurrentPageIndex)
        ' If the refreshed page has no rows left, the cancel-all handler runs with lnkCancelAll as
        ' sender to reset the form.
        If gridTE.Items.Count = 0 Then
            lnkCancelAll_Click(lnkCancelAll, Nothing)
        End If
        ' Clears the grid selection so no row stays highlighted after the reload.
        gridTE.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' All control changes depend on gb_SecurityOn; when security is off, only print, submit and
    ''' approve are enabled and everything else keeps its current state.
    ''' </summary>
    Private Sub setSecurity()
        '***************
        'Set rights of individual users
        '***************
        If Session("gb_SecurityOn") = True Then
            '***********************Permission For Find Record******************************
            If Session("MainSecurity_Find") = False Then
                lnkFind.Enabled = False
            Else
                lnkFind.Enabled = True
            End If
            '***********************Permission For Find Record Ends******************************
            'TC Permission
            If Session("giAllowToUseTC") = False OrElse Session("Module_AllowToUse_SV_Only") = False Then
                ' Either flag being False stops the page: OrElse ends the check at the first
                ' False, and Response.End halts the rest of the request after writing the message.
                Response.Write(gs_SecurityPermissionMessage)
                Response.End()
            End If
            'Update Permisson
            If Session("giTEAllowUpdate") = True Then
                lnkUpdate.Enabled = True
            Else
                lnkUpdate.Enabled = False
                lnkUpdate.Enabled = False
            End If

            'Delete Permisson
            If Session("giTEAllowDelete") = True Then
                lnkDelete.Enabled = True
            Else
                lnkDelete.Enabled = False
            End If

            'Add Permisson
            If Session("giTEAllowAddNew") = True Then
                lnkSave.Enabled = True
                lnkNew.Enabled = True
            Else
                lnkSave.Enabled = False
                lnkNew.Enabled = False
            End If

            If Session("giTERUDNUrTEs") = True Then
            End If

            If Session("giAllowBN_NB") = True Then
                chkBillable.Enabled = True
            Else
                chkBillable.Enabled = False
            End If

            If Session("giAllowToApproveTEs") = True Then
                chkApproved.Enabled = True
                lnkApprove.Enabled = True
            Else
                lnkApprove.Enabled = False
                chkApproved.Enabled = False
            End If

            ' In a single-line If, both statements after Else belong to the Else part, so the
            ' onclick handler is removed only when printing is not allowed.
            If Session("giTEAllowPrint") = True Then lnkPrint.Enabled = True Else lnkPrint.Enabled = False : lnkPrint.Attributes.Remove("onclick")

            If Session("giTEAdjustDateBeyondSystemSettings") = True Then
            End If

            If Session("gi_TEAllowBilledEdit") = True Then
                ' The flag is passed to client script through a hidden field; assigning True
                ' stores its string form.
                hdnEditBilledEntry.Value = True
            End If
            'Enhancement#2447
            If Session("giTEAllowMemo") = True Then
                txtTEMemo.Enabled = True
            Else
                txtTEMemo.Enabled = False
            End If
            'End of Enhancement#2447
            If Session("gi_TEShowBill_CostRates") = True Then
                ' Bill and cost rates are shown or hidden as a pair here; the next block can then
                ' hide the cost rate alone.
                SetVisibilityCssStyle(txtTEBillRate, True)
                SetVisibilityCssStyle(txtTECostRate, True)
                lblTECostRate.Visible = True
                lblTEBillRate.Visible = True
            Else
                SetVisibilityCssStyle(txtTEBillRate, False)
                SetVisibilityCssStyle(txtTECostRate, False)
                lblTECostRate.Visible = False
                lblTEBillRate.Visible = False
            End If

            ' This must run after the show/hide block above, because it overrides a cost rate that
            ' block may just have made visible.
            If Session("gi_TEHideCostRate") = True Then
                SetVisibilityCssStyle(txtTECostRate, False)
                lblTECostRate.Visible = False
            End If

            If Session("gi_TEAllowPostedEdit") = True Then
            End If

            If Session("gi_TEAllowDescriptionEdit") = True Then
                txtTEDescription.Enabled = True
            Else
                txtTEDescription.Enabled = False
            End If

            If Session("gi_TEAllow_RUD_EmpMNGR") = True Then
            End If

            If Session("gi_TEAllow_OT") = True Then
                chkOT.Enabled = True
            Else
                chkOT.Enabled = False
            End If

            If Session("giTEAccesTopEval") = True Then
            End If

            'Enhancement #2530
            If Session("gi_TEShowClassification") = False Then
                ' The textbox gets both display and visibility styles, while the label and list
                ' get only display.
                txtClassification.Style.Add("display", "none")
                txtClassification.Style.Add("visibility", "hidden")
                lblClassification.Style.Add("display", "none")
                lstClassification.Style.Add("display", "none")
            Else
                txtClassification.Style.Add("display", "block")
                txtClassification.Style.Add("visibility", "visible")
                lblClassification.Style.Add("display", "block")
                lstClassification.Style.Add("display", "block")
            End If
            ' Turning classification off makes the textbox read-only and hides its picker list, so
            ' the field can no longer be changed from the page.
            If (Session("giAllowClassificationTE") = False) Then
                txtClassification.Attributes.Add("readonly", "readonly")
                SetVisibilityCssStyle(lstClassification, False)
            Else
                txtClassification.Attributes.Remove("readonly")
                SetVisibilityCssStyle(lstClassification, True)
            End If

            '************************************* EXTRA CODE ADDED FOR THE CUSTOM LABELS ENHANCEMENTS
            'CUSTOM LABEL SECURITY AND CONTROL
            If Session("gi_TEShowCustom_1") = False Then
                txtOther1.Visible = False
                lblOther1.Visible = False
            Else
                txtOther1.Visible = ViewState("ShowCustomTE_1_UserPref")
                lblOther1.Visible = ViewState("ShowCustomTE_1_UserPref")
            End If
            If Session("gi_TEShowCustom_2") = False Then
                txtOther2.Visible = False
                lblOther2.Visible = False
            Else
                txtOther2.Visible = ViewState("ShowCustomTE_2_UserPref")
                lblOther2.Visible = ViewState("ShowCustomTE_2_UserPref")
            End If
            If Session("gi_TEShowCustom_3") = False Then
                txtOther3.Visible = False
                lblOther3.Visible = False
            Else
                txtOther3.Visible = ViewState("ShowCustomTE_3_UserPref")
                lblOther3.Visible = ViewState("ShowCustomTE_3_UserPref")
            End If
            If Session("gi_TEShowCustom_4") = False Then
                txtOther4.Visible = False
                lblOther4.Visible = False
            Else
                txtOther4.Visible = ViewState("ShowCustomTE_4_UserPref")
                lblOther4.Visible = ViewState("ShowCustomTE_4_UserPref")
            End If
            If Session("gi_TEShowCustom_5") = False Then
                txtOther5.Visible = False
                lblOther5.Visible = False
            Else
                txtOther5.Visible = ViewState("ShowCustomTE_5_UserPref")
                lblOther5.Visible = ViewState("ShowCustomTE_5_UserPref")
            End If
            If Session("gi_TEShowCustom_6") = False Then
                txtOther6.Visible = False
                lblOther6.Visible = False
            Else
                txtOther6.Visible = ViewState("ShowCustomTE_6_UserPref")
                lblOther6.Visible = ViewState("ShowCustomTE_6_UserPref")
            End If

            If Session("gi_TEAllowMarkTimeAsXtra") = False Then
                chkXtra.Enabled = False
            Else
                chkXtra.Enabled = True
            End If

            'Enhancement #2884
            If ViewState("giTE_HideIncomeAccount") = True Then
                txtIncomeAccount.Style.Add("display", "none")
                txtIncomeAccount.Style.Add("visibility", "hidden")
                lblIncomeAcount.Style.Add("display", "none")
                lstIncomeAccount.Style.Add("display", "none")
            Else
                txtIncomeAccount.Style.Add("display", "block")
                txtIncomeAccount.Style.Add("visibility", "visible")
                lblIncomeAcount.Style.Add("display", "block")
                lstIncomeAccount.Style.Add("display", "block")
            End If

            If ViewState("giTE_HideExpenseAccount") = True Then
                txtExpenseAccount.Style.Add("display", "none")
                txtExpenseAccount.Style.Add("visibility", "hidden")
                lblExpenseAccount.Style.Add("display", "none")
                lstExpenseAccount.Style.Add("display", "none")
            Else
                txtExpenseAccount.Style.Add("display", "block")
                txtExpenseAccount.Style.Add("visibility", "visible")
                lblExpenseAccount.Style.Add("display", "block")
                lstExpenseAccount.Style.Add("display", "block")
            End If
        Else
            ' Only these three controls are forced on when security is off; all other controls
            ' keep their current state.
            lnkPrint.Enabled = True
            lnkSubmit.Enabled = True
            chkApproved.Enabled = True
        End If

    End Sub

End Class
