' Code-behind for the time entry page. It checks custom field text against declared types, and
' loads custom captions and field types from the CustomLabel table into labels, grid headers and
' session keys. It opens the file attachment window for the current entry through a registered
' popup script, and switches the page between list view and edit mode. The label loader stores
' field types under the OtherNTypeAct session keys as free strings. The validator compares its
' per-field type array against NUMERIC, DATE and CURRENCY. Both the validator and the attachment
' routine write Session("gs_TC1FocusID") to steer which control gets focus.
Imports System.Data.OleDb
Imports BQTimeLock2017Netx64

Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Configuration
Imports System.Data
Imports System.Object
Imports System
Imports System.Web.HttpServerUtility
Imports System.Web.UI.WebControls


Imports Microsoft.Exchange.Services
Imports Microsoft.Exchange.WebServices.Data
Imports System.Globalization
Imports System.IO.File
Imports System.Net.Mail


Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Checks each txtOther(i) against othertype(i), so othertype must be at least as long as
    ''' txtOther. Bad entries are cleared instead of failing the call, and the result is True once
    ''' the loop completes. Any exception skips the assignment below, and the function then returns
    ''' its default of False.
    ''' </summary>
    Private Function fp_ValidateActivity_CustomFields(ByVal txtOther() As TextBox, ByVal othertype() As String) As Boolean

        Try
            Dim intIndex As Int16
            Dim strType As String

            For intIndex = 0 To txtOther.Length - 1
                ' Blank boxes are skipped, so an empty value is accepted whatever its type.
                If Not txtOther(intIndex).Text.Trim = "" Then
                    ' The type is compared in upper case, so "numeric" and "Numeric" both match.
                    ' Any other type string, including an empty one, leaves the text untouched.
                    strType = othertype(intIndex).ToUpper()
                    If strType = "NUMERIC" Then
                        If Not IsNumeric(txtOther(intIndex).Text.Trim) Then
                            txtOther(intIndex).Text = ""
                            ' Each rejection overwrites this session key, so focus goes to the
                            ' last rejected box in array order.
                            Session("gs_TC1FocusID") = txtOther(intIndex).ClientID
                        End If
                    ElseIf strType = "DATE" Then
                        If Not IsDate(txtOther(intIndex).Text.Trim) Then
                            txtOther(intIndex).Text = ""
                            Session("gs_TC1FocusID") = txtOther(intIndex).ClientID
                        End If
                    ElseIf strType = "CURRENCY" Then
                        Try
                            ' Currency text is parsed with NumberStyles.Currency under the current
                            ' culture and stored as a plain number. For example, "$1,234.5" under
                            ' a culture using $ and comma grouping becomes "1234.5" before the
                            ' currency formatting below.
                            txtOther(intIndex).Text = Convert.ToString(Double.Parse(txtOther(intIndex).Text.Trim, System.Globalization.NumberStyles.Currency))
                            txtOther(intIndex).Text = Format(txtOther(intIndex).Text.Trim, "Currency")
                        Catch exc As Exception
                            ' A parse or format failure clears the box and marks it for focus, the
                            ' same as the NUMERIC and DATE cases.
                            txtOther(intIndex).Text = ""
                            Session("gs_TC1FocusID") = txtOther(intIndex).ClientID
                        End Try
                    End If
                End If
            Next

            fp_ValidateActivity_CustomFields = True
        Catch exc As Exception

        End Try
    End Function


    ''' <summary>
    ''' Resets and rebuilds every caption-related setting in a fixed order. First the session type
    ''' keys are cleared, then project and employee label defaults are set, then grid headers are
    ''' renamed. Next come the tax, hours and comp-time captions, and last the Other1 to Other6 rows
    ''' from CustomLabel.
    ''' </summary>
    Private Sub fp_GetCustomLabelAndTypes_CustomFields()
        Dim sReturnValue As String = String.Empty
        Dim sSql As String
        Dim dr As IDataReader = Nothing

        ' Types are cleared first, so a field with no CustomLabel row ends with an empty type,
        ' which the validator does not check.
        Session("Other1TypeAct") = ""
        Session("Other2TypeAct") = ""
        Session("Other3TypeAct") = ""
        Session("Other4TypeAct") = ""
        Session("Other5TypeAct") = ""
        Session("Other6TypeAct") = ""

        ' initialize so if not defined in custom label will default to nothing
        Session("B-Hrs") = ""

        ' Defaults are set before the header renames below, so the Project and Project Name
        ' headers never get an empty label.
        If Session("gs_Project_CusLabels_0") = "" Then
            Session("gs_Project_CusLabels_0") = "Project"
        End If

        If Session("gs_Employee_CusLabels_0") = "" Then
            Session("gs_Employee_CusLabels_0") = "Employee"
        End If

        ' Each rename is guarded, so a grid without that column is skipped instead of throwing.
        If Not GetColumnByHeaderText(gridTE, "Project") Is Nothing Then
            GetColumnByHeaderText(Me.gridTE, "Project").HeaderText = IIf(Session("gs_Project_CusLabels_0") = "", "Project", Session("gs_Project_CusLabels_0"))
        End If


        If Not GetColumnByHeaderText(Me.gridTE, "Employee") Is Nothing Then
            GetColumnByHeaderText(Me.gridTE, "Employee").HeaderText = IIf(Session("gs_Employee_CusLabels_0") = "", "Employee", Session("gs_Employee_CusLabels_0"))
        End If

        If Not GetColumnByHeaderText(Me.gridTE, "Activity") Is Nothing Then
            ' The Activity header has no default and takes whatever is stored under
            ' Activity_CustomLabel.
            GetColumnByHeaderText(Me.gridTE, "Activity").HeaderText = Session("Activity_CustomLabel")
        End If

        If Not GetColumnByHeaderText(Me.gridTE, "Project Name") Is Nothing Then
            ' The header is derived from the project label. For example, a label of "Job" gives
            ' "Job Name".
            GetColumnByHeaderText(Me.gridTE, "Project Name").HeaderText = Session("gs_Project_CusLabels_0") & " Name"
        End If


        sReturnValue = ""

        ' Each caption replaces the markup text only when the setting is non-empty, with " :"
        ' appended. For example, "GST" gives "GST :".
        sReturnValue = gf_GetSingleCustomLabelSetting("Activity Code", "Tax1", "cFieldCaption", "")
        If sReturnValue <> "" Then
            Me.lblTETax1.Text = sReturnValue & " :"
        End If

        sReturnValue = gf_GetSingleCustomLabelSetting("Activity Code", "Tax2", "cFieldCaption", "")
        If sReturnValue <> "" Then
            Me.lblTETax2.Text = sReturnValue & " :"
        End If

        sReturnValue = gf_GetSingleCustomLabelSetting("Activity Code", "Tax3", "cFieldCaption", "")
        If sReturnValue <> "" Then
            Me.lblTETax3.Text = sReturnValue & " :"
        End If


        ' B-Hrs was reset to "" at the top, so a caption removed from the settings does not linger
        ' from an earlier call.
        sReturnValue = gf_GetSingleCustomLabelSetting("Time Entry", "B-Hrs", "cFieldCaption", "")
        If sReturnValue <> "" Then
            Me.lblTEHours.Text = sReturnValue & " :"
            Session("B-Hrs") = sReturnValue
        End If
        sReturnValue = gf_GetSingleCustomLabelSetting("Time Entry", "C-Time", "cFieldCaption", "")
        If sReturnValue <> "" Then
            Me.chkComp.Text = sReturnValue
        End If

        'Custom Labels
        sSql = "SELECT cFieldName,cFieldCaption,cFieldMask,cFieldType" & " FROM CustomLabel WHERE cTableName = '" & "Time Entry" & "'"

        Try
            ' The reader uses the connection held in Session("cnGlobal"), and the loop is inside
            ' the Try so any read error is swallowed.
            dr = gf_ExecuteReader(sSql, Session("cnGlobal"))

            While dr.Read()
                ' Field names are matched in upper case, and rows other than OTHER1 to OTHER6 are
                ' ignored. If a name appears in more than one row, the last row read wins.
                Select Case CType(dr("cFieldName"), String).ToUpper()
                    Case "OTHER1"
                        ' This key is written only for a non-null caption, so a null caption
                        ' leaves any earlier value in place. The label falls back to "Custom 1:"
                        ' because a DBNull converts to an empty string.
                        If Not IsDBNull(dr("cFieldCaption")) Then
                            Session("Act_CustomLabel_Other1") = dr("cFieldCaption")
                        End If
                        If dr("cFieldCaption").ToString() <> "" Then
                            lblOther1.Text = dr("cFieldCaption") & ":"
                        Else
                            lblOther1.Text = "Custom 1:"
                        End If
                        ' The raw caption, which may be DBNull, goes into the caption key, while
                        ' the type key gets the field type joined with "".
                        Session("Other1CaptionAct") = dr("cFieldCaption")
                        Session("Other1TypeAct") = dr("cFieldType") & ""

                    Case "OTHER2"
                        If Not IsDBNull(dr("cFieldCaption")) Then
                            Session("Act_CustomLabel_Other2") = dr("cFieldCaption")
                        End If
                        If dr("cFieldCaption").ToString() <> "" Then
                            lblOther2.Text = dr("cFieldCaption") & ":"
                        Else
                            lblOther2.Text = "Custom 2:"
                        End If
                        Session("Other2CaptionAct") = dr("cFieldCaption")
                        Session("Other2TypeAct") = dr("cFieldType") & ""


                    Case "OTHER3"
                        If Not IsDBNull(dr("cFieldCaption")) Then
                            Session("Act_CustomLabel_Other3") = dr("cFieldCaption")
                        End If

                        If dr("cFieldCaption").ToString() <> "" Then
                            lblOther3.Text = dr("cFieldCaption") & ":"
                        Else
                            lblOther3.Text = "Custom 3:"
                        End If
                        Session("Other3CaptionAct") = dr("cFieldCaption")
                        Session("Other3TypeAct") = dr("cFieldType") & ""


                    Case "OTHER4"
                        If Not IsDBNull(dr("cFieldCaption")) Then
                            Session("Act_CustomLabel_Other4") = dr("cFieldCaption")
                        End If

                        If dr("cFieldCaption").ToString() <> "" Then
                            lblOther4.Text = dr("cFieldCaption") & ":"
                        Else
                            lblOther4.Text = "Custom 4:"
                        End If
                        Session("Other4CaptionAct") = dr("cFieldCaption")
                        Session("Other4TypeAct") = dr("cFieldType") & ""


                    Case "OTHER5"
                        If Not IsDBNull(dr("cFieldCaption")) Then
                            Session("Act_CustomLabel_Other5") = dr("cFieldCaption")
                        End If

                        If dr("cFieldCaption").ToString() <> "" Then
                            lblOther5.Text = dr("cFieldCaption") & ":"
                        Else
                            lblOther5.Text = "Custom 5:"
                        End If
                        Session("Other5CaptionAct") = dr("cFieldCaption")
                        Session("Other5TypeAct") = dr("cFieldType") & ""
                    Case "OTHER6"
                        If Not IsDBNull(dr("cFieldCaption")) Then
                            Session("Act_CustomLabel_Other6") = dr("cFieldCaption")
                        End If

                        If dr("cFieldCaption").ToString() <> "" Then
                            lblOther6.Text = dr("cFieldCaption") & ":"
                        Else
                            lblOther6.Text = "Custom 6:"
                        End If
                        Session("Other6CaptionAct") = dr("cFieldCaption")
                        Session("Other6TypeAct") = dr("cFieldType") & ""

                End Select

            End While
            ' After a failure mid-read, the labels set so far keep their new text and the rest
            ' keep their defaults. The Finally block closes the reader in every case.
            gp_CloseReader(dr)

        Catch ex As Exception

        Finally
            gp_CloseReader(dr)
            sSql = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' The link click only delegates to the attachment routine.
    ''' </summary>
    Protected Sub lnkAttachFiles_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAttachFiles.Click
        fp_AttachFiles()
    End Sub

    ''' <summary>
    ''' Works out the entry ID and its bill status, then registers a script that opens
    ''' FileAttach.aspx in a named popup window.
    ''' </summary>
    Private Sub fp_AttachFiles()
        '/*
        '   PARAMETERS:
        '
        '   RETURNS:      Nothing
        '
        '   DESCRIPTION:   Attach files to ids
        '
        '   MODIFIED:
        '   Replaced Response.redirect with a javascript popup window.		11/30/04
        '*/
        Dim strWinJave As System.Text.StringBuilder
        ' Both values default to empty. An empty ID means no script is registered, and an empty
        ' status is sent as an empty Billed parameter.
        Dim strUniqueID As String = ""
        Dim strBilled As String = ""

        ' Fix TFS 3385 - this attached file screen looks at a proc to determine if we can display
        ' approved and invoiced records (which initilzed to, but should not to hide anything)
        Session("gs_TC1FocusID") = "DoNotFocus" ' Setting this will prevent the setfocusss proc in tmp common module from doing anything.  TC1 now uses tabs.


        ' The ID comes from the edit box first, then the TEID query string, and only then the
        ' link-file GUID stored in session. Bill status is looked up only in that last case.
        strUniqueID = txtTEID.Text.Trim
        If strUniqueID = "" Then    ' will get blank when attaching on lookups...
            If Not Request.QueryString("TEID") Is Nothing AndAlso Request.QueryString("TEID") <> String.Empty Then
                strUniqueID = Request.QueryString("TEID")
            ElseIf Not Session("TC1_AJAX_LinkFileGuid") Is Nothing Then
                ' Fix 4291, 2/22/2017.  Fix 4053 broke the link file as we moved it to the modals form.
                strUniqueID = Session("TC1_AJAX_LinkFileGuid")
                Dim guidCheck As Guid
                ' The lookup runs only when the session value parses as a GUID. The SQL provider
                ' gets the GUID quoted inside braces, and other providers get braces alone.
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    If Guid.TryParse(strUniqueID, guidCheck) Then
                        strBilled = gf_ExecuteQueryScalar("SELECT TEBillStatus FROM TimeEntry WHERE TEID =  '{" & strUniqueID & "}';", Session("cnGlobal"))
                    End If
                Else
                    If Guid.TryParse(strUniqueID, guidCheck) Then
                        strBilled = gf_ExecuteQueryScalar("SELECT TEBillStatus FROM TimeEntry WHERE TEID = {" & strUniqueID & "};", Session("cnGlobal"))
                    End If
                End If
            End If

        End If

        ' A selected grid row overrides any bill status found by the lookup above, using the row's
        ' TEBillStatus cell.
        If Not Me.gridTE Is Nothing Then
            If Me.gridTE.Items.Count > 0 Then
                If Me.gridTE.SelectedIndex <> -1 Then

                    With Me.gridTE.SelectedItem.Cells
                        strBilled = .Item(GetDataGridBoundColumnIndexByName(Me.gridTE, "TEBillStatus")).Text
                    End With
                End If
            End If
        End If


        strWinJave = New System.Text.StringBuilder()

        strWinJave.Append("<script language=javascript> ")
        strWinJave.Append("function openWindow() {")

        ' The ID is URL-escaped and then JavaScript-encoded because it sits inside a single-quoted
        ' script string. Type is always 2.
        strWinJave.Append("var Wnd=window.open('../FileAttach/FileAttach.aspx?ID=" & System.Web.HttpUtility.JavaScriptStringEncode(Uri.EscapeDataString(strUniqueID)))
        strWinJave.Append("&Type=" & 2)

        strWinJave.Append("&" & "Billed=" & System.Web.HttpUtility.JavaScriptStringEncode(If(strBilled, String.Empty)))
        strWinJave.Append("'")

        strWinJave.Append("," & "'" & "FileAttach" & "'")

        ' The window feature string comes straight from Session("FileLinkingWindowsOpenParams").
        strWinJave.Append("," & Session("FileLinkingWindowsOpenParams") & ");")

        strWinJave.Append("Wnd.focus();")
        strWinJave.Append("return false;")

        strWinJave.Append("}")
        strWinJave.Append("openWindow();")
        strWinJave.Append("</script>")

        ' The script key "MyWin" registers at most one such block per response, and nothing is
        ' registered when no ID was found.
        If strUniqueID <> "" Then
            ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "MyWin", strWinJave.ToString)
        End If

    End Sub


    ''' <summary>
    ''' True switches to list view and False switches to edit mode. Each branch sets the same
    ''' controls to opposite states, so a control changed in one branch usually needs a matching
    ''' change in the other.
    ''' </summary>
    Private Sub fp_HideEditPanel(ByVal bln_HideEditPanel As Boolean)

        If bln_HideEditPanel Then
            ' View Mode
            Me.divLink.Style("visibility") = "block"
            ' This hidden field lets client script tell which mode the page is in.
            Me.hdnIsInEditMode.Value = "false"
            ' Show the Approval mode of time entries.
            Me.lnkApprove.Visible = True

            Session("TCViewMode") = "View"
            Me.pnlEdit.Style.Add("display", "none")
            Me.pnlSelection.Style.Add("display", "block")
            Me.pnlSelection.Style.Add("border-bottom", "solid 1px #CCCCCC")
            Me.gridTE.Style.Add("display", "block")

            ' shrink grid to make the rest of the components visible  
            Me.gridTE.Style.Add("top", "120px")

            Me.pnlNewEntry.Style.Add("display", "block")
            Me.lblQuickEntry.Style.Add("display", "block")

            ' Disable the Quick Rntry New section in user came from drill out.
            If Not Request.QueryString("ShowTimeEntryDetails") Is Nothing Then
                ' When the page is opened with a non-empty ShowTimeEntryDetails query value, quick
                ' entry and New are disabled in list view.
                If Request.QueryString("ShowTimeEntryDetails") <> "" Then
                    Me.pnlNewEntry.Enabled = False
                    Me.lnkNew.Enabled = False
                End If
            End If

            ' Save and Update are disabled as well as hidden, so they cannot post back in list
            ' view.
            Me.lnkSave.Enabled = False
            Me.lnkUpdate.Enabled = False

            Me.lnkSave.Visible = False
            Me.lnkUpdate.Visible = False
            Me.lnkCancelAll.Visible = False
            Me.lnkAttachFiles.Visible = False
            Me.lnkWorkFlow.Visible = False
            Me.lnkFind.Visible = True
            Me.lnkDelete.Visible = False

            Me.lnkWorkFlow.Enabled = False
            ' Removing href keeps the disabled workflow link from navigating.
            Me.lnkWorkFlow.Attributes.Remove("href")

            Me.lnkSubmit.Visible = True

            Me.lblRows.Style.Add("display", "inline-block")

            Me.ddRows.Style.Add("display", "inline-block")
            Me.pnlViewBy.Enabled = True

            Me.lstcmbEmp1.Visible = True
            Me.lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Time_Entry_List.htm','false')")

            Me.lnkNext.Enabled = False
            Me.lnkPrevious.Enabled = False
            Me.lnkNext.Visible = False
            Me.lnkPrevious.Visible = False

            Me.pnlTotal.Style("visibility") = "visible"

            ' The totals panel is made visible first, then hidden again when Show Totals is
            ' unchecked.
            If Me.chkShowTotals.Checked Then
                Me.pnlTotal.Style("display") = "block"
            Else
                Me.pnlTotal.Style("display") = "none"
                Me.pnlTotal.Style("visibility") = "hidden"
            End If

            Me.LnkPaste.Visible = True
            Me.LnkPasteSpecial.Visible = True
            Me.chkShowTotals.Style("display") = "block"
            Me.chkShowControlHours.Style("display") = "none"
            Me.pnlSummary.Style("display") = "none"
            Me.lnkChange.Visible = True
            ' Start and stop time controls follow the SHOW_START_STOP session flag the same way in
            ' both modes.
            If Session("SHOW_START_STOP") = True Then
                mdlWebUI.SetVisibilityCssStyle(ddStartTime, True)
                mdlWebUI.SetVisibilityCssStyle(ddStopTime, True)
                mdlWebUI.SetVisibilityCssStyle(Label1, True)
                mdlWebUI.SetVisibilityCssStyle(Label2, True)
            Else
                mdlWebUI.SetVisibilityCssStyle(ddStartTime, False)
                mdlWebUI.SetVisibilityCssStyle(ddStopTime, False)
                mdlWebUI.SetVisibilityCssStyle(Label1, False)
                mdlWebUI.SetVisibilityCssStyle(Label2, False)
            End If
        Else
            ' Edit Mode
            Me.divLink.Style("visibility") = "hidden"
            Me.hdnIsInEditMode.Value = "true"
            Me.LnkPaste.Visible = False
            ' No Approval when in edit mode.
            Me.lnkApprove.Visible = False
            Me.chkShowTotals.Style("display") = "none"
            Me.chkShowControlHours.Style("display") = "block"

            ' The summary panel takes space, so the edit panel moves down to 140px when control
            ' hours are shown and sits at 110px otherwise.
            If Me.chkShowControlHours.Checked = True Then
                Me.pnlSummary.Style("display") = "block"
                Me.pnlEdit.Style.Add("top", "140px")

            Else
                Me.pnlSummary.Style("display") = "none"
                Me.pnlEdit.Style.Add("top", "110px")

            End If

            Me.pnlNewEntry.Style.Add("display", "none")
            Me.lblQuickEntry.Style.Add("display", "none")
            Me.LnkPasteSpecial.Visible = False

            Me.pnlEdit.Style.Add("display", "block")
            Me.pnlSelection.Style.Add("display", "none")
            Me.gridTE.Style.Add("display", "none")
            ' Disappear the Grid
            Me.gridTE.Style.Add("top", "640px")

            Me.pnlTotal.Style("visibility") = "hidden"
            Me.pnlTotal.Style("display") = "none"


            Me.lnkSave.Visible = True

            ' Update is available in edit mode only when Session("giTEAllowUpdate") allows it.
            Me.lnkUpdate.Enabled = Session("giTEAllowUpdate")
            Me.lnkUpdate.Visible = True
            Me.lnkCancelAll.Visible = True
            Me.lnkAttachFiles.Visible = True

            Me.lnkWorkFlow.Visible = True
            Me.lnkFind.Visible = False
            Me.lnkDelete.Visible = True

            Me.lnkWorkFlow.Enabled = True
            Me.lnkSubmit.Visible = False

            Me.lblRows.Style.Add("display", "none")
            Me.ddRows.Style.Add("display", "none")
            Me.pnlViewBy.Enabled = False
            Me.lstcmbEmp1.Visible = False

            Me.lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Time_Entry_Details.htm','false')")

            Me.lnkNext.Visible = True
            Me.lnkPrevious.Visible = True
            Me.lnkNext.Enabled = True
            Me.lnkPrevious.Enabled = True
            If Session("SHOW_START_STOP") = True Then
                mdlWebUI.SetVisibilityCssStyle(ddStartTime, True)
                mdlWebUI.SetVisibilityCssStyle(ddStopTime, True)
                mdlWebUI.SetVisibilityCssStyle(Label1, True)
                mdlWebUI.SetVisibilityCssStyle(Label2, True)
            Else
                mdlWebUI.SetVisibilityCssStyle(ddStartTime, False)
                mdlWebUI.SetVisibilityCssStyle(ddStopTime, False)
                mdlWebUI.SetVisibilityCssStyle(Label1, False)
                mdlWebUI.SetVisibilityCssStyle(Label2, False)
            End If

            Dim mstrUserID As String = ""

            Dim mstrProjectID As String

            ' In view-by choices 0 and 2, the timecard owner is read from txtEmpProj. Otherwise it
            ' comes from the EmployeeID cell of the selected grid row, and stays empty when no row
            ' is selected or the grid is unbound.
            If Me.cmbViewBy.SelectedIndex = 0 Or Me.cmbViewBy.SelectedIndex = 2 Then
                mstrUserID = txtEmpProj.Text
            Else

                If (Not Me.gridTE.DataSource Is Nothing) Then
                    If Me.gridTE.Items.Count > 0 Then
                        If Me.gridTE.SelectedIndex <> -1 Then

                            With Me.gridTE.SelectedItem.Cells
                                mstrUserID = .Item(GetDataGridBoundColumnIndexByName(Me.gridTE, "EmployeeID")).Text
                            End With

                        End If
                    End If
                End If
            End If


            ' The general approve permission is applied first, so the own-time check below can
            ' only take it away.
            If Session("giAllowToApproveTEs") = True Then
                chkApproved.Enabled = True
            Else
                chkApproved.Enabled = False
            End If

            'PRJ-45406 - If the user is also the timecard owner and "gi_TEAllowApproveOwnTime" is not set to yes, don't let the user approve. 
            If mstrUserID.ToUpper() = (Session("gs_UserID").ToString().ToUpper()) _
                And Session("gi_TEAllowApproveOwnTime") = False Then
                ' The user ID comparison ignores case, so an owner "abc" and a user "ABC" count as
                ' the same person.
                Me.chkApproved.Enabled = False
            End If
            ' get from PRO_GetDataTable

            If Not cmbViewBy.SelectedIndex() = 1 Then
                ' Project control is read from the selected row's ProjectID, except in view-by
                ' choice 1. When no row qualifies, the previous UseProjectCtrl session value is
                ' kept.
                If Not Me.gridTE.DataSource Is Nothing Then
                    If Me.gridTE.Items.Count > 0 Then
                        If Me.gridTE.SelectedIndex <> -1 Then
                            With Me.gridTE.SelectedItem.Cells
                                mstrProjectID = .Item(GetDataGridBoundColumnIndexByName(Me.gridTE, "ProjectID")).Text
                                Session("UseProjectCtrl") = gf_IsProjectControlON(mstrProjectID, Session("cnGlobal"))
                            End With
                        End If
                    End If
                End If
            End If

            If Not Me.gridTE.DataSource Is Nothing Then
                If Me.gridTE.Items.Count > 0 Then
                    If Me.gridTE.SelectedIndex <> -1 Then
                        ' The selected row index is kept in ViewState so the list can return to
                        ' the same row.
                        Me.ViewState("ReturnGridSelectedIndex") = Me.gridTE.SelectedIndex
                    End If
                End If
            End If


            ' An unset session value turns project control off for obj_GetDataTable.
            If Session("UseProjectCtrl") Is Nothing = False Then
                obj_GetDataTable.ProjectControl = Session("UseProjectCtrl")
            Else
                obj_GetDataTable.ProjectControl = False
            End If

            ' Change is hidden in edit mode and shown again in list view.
            Me.lnkChange.Visible = False
        End If
    End Sub

End Class
