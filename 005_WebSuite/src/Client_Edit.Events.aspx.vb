' Handles the events of the client edit page: buttons for saving, updating, paging, printing,
' tasks, attachments and contacts, plus validation of the custom "other" fields. Most handlers
' pass the client ID in txtCliID into queries, popup URLs or redirects, so that box must hold the
' current client before they run. Paging between clients walks a session Hashtable keyed "CliID" &
' n, with the position kept in ViewState("rowIndex"). Permission flags held in session
' (AllowAddNew_Client, AllowUpdate_Client, AllowAddNew_ProjthroClient) decide which links are
' enabled. fp_GetProjectSecurity sets the project-add flag that chkAutoAdd_CheckedChanged reads
' later.
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class Client_Edit
    Inherits BasePage

#Region "Validate other field values based on Data Type in Cusomization Table"
    ''' <summary>
    ''' Checks custom fields against their declared types. txtOther and othertype are parallel
    ''' arrays, so othertype(i) gives the type of txtOther(i). Empty boxes are skipped. The type
    ''' name is upper-cased, so "numeric" and "Numeric" both match. On the first bad value the
    ''' method shows an alert, clears that box and returns False, and the later boxes are not
    ''' checked. It returns True only when every non-empty box passes.
    ''' </summary>
    Private Function fp_ValidateClientOther(ByVal txtOther() As TextBox, ByVal othertype() As String) As Boolean
        Try
            Dim iCount As Int16
            For iCount = 0 To txtOther.Length - 1
                If txtOther(iCount).Text <> "" Then

                    ' Any type other than NUMERIC, DATE or CURRENCY falls through to Case Else and
                    ' is accepted as is.
                    Select Case othertype(iCount).ToUpper
                        Case "NUMERIC"
                            'ToCheck Numeric Values
                            If IsNumeric(txtOther(iCount).Text.Trim) = False Then
                                'Display invalid Value Message
                                Page.ClientScript.RegisterClientScriptBlock(GetType(Client_Edit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("Client_CustomLabel") & "','Please enter a valid Numeric Value.'); </script>")
                                txtOther(iCount).Text = ""
                                Return (False)
                            End If
                        Case "DATE"
                            'ToCheck Date Values
                            If IsDate(txtOther(iCount).Text.Trim) = False Then
                                'Display invalid Value Message
                                Page.ClientScript.RegisterClientScriptBlock(GetType(Client_Edit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("Client_CustomLabel") & "','Please enter a valid Date.'); </script>")
                                txtOther(iCount).Text = ""
                                Return (False)
                            End If
                        Case "CURRENCY"

                            'ToCheck Currency Values
                            Try
                                ' Parses with NumberStyles.Currency under the current culture. For
                                ' example, "$1,234.50" becomes 1234.5 under en-US. The next line
                                ' rewrites the text with the Currency named format, so the box
                                ' ends up in one consistent display form.
                                txtOther(iCount).Text = Convert.ToString((Double.Parse(txtOther(iCount).Text.Trim, System.Globalization.NumberStyles.Currency)))
                                txtOther(iCount).Text = Format(txtOther(iCount).Text.Trim, "Currency")
                            Catch ex As Exception
                                Page.ClientScript.RegisterClientScriptBlock(GetType(Client_Edit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("Client_CustomLabel") & "','Please enter a valid Currency Value. '); </script>")
                                txtOther(iCount).Text = ""
                                Return (False)
                            End Try
                        Case Else
                            'No validation required for string data type
                    End Select
                End If
            Next
            Return (True)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region


    Private Sub lnkHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkHelp.Click
        Session("ClientMode") = ""
    End Sub
    ''' <summary>
    ''' Runs after the Save link is clicked. The record is saved, the controls are switched to their
    ''' post-save state, and the buffer flag is reset to "0" to mark that no changes are pending.
    ''' </summary>
    Protected Sub lnkSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        fp_SaveRecord()
        fp_HideShowControls()
        txtBufferState.Value = "0"
        'When showing after save always show edit buttons and hide save button
        lnkClone.Enabled = Session("AllowAddNew_Client")
        lnkNew.Enabled = Session("AllowAddNew_Client")
        ' When the page was opened from the write-checks screen and validation passed, the saved
        ' client ID is copied into the opener's txtPayee box and this window closes. If the opener
        ' cannot be reached, the window still closes. JavaScriptStringEncode keeps quotes in the
        ' ID from ending the script string.
        If Me.ViewState("ValidationFailed") = False Then
            If Not Me.ViewState("FromWriteChecks") Is Nothing Then
                If Me.ViewState("FromWriteChecks") = True Then
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Client_Edit), "ClientPayee", "<script language=Javascript> try{ parent.window.opener.document.getElementById('txtPayee')." & _
                                                            "value='" & HttpUtility.JavaScriptStringEncode(txtCliID.Text) & "'; " & _
                                                                "window.close(); }catch(e){window.close();};</script>")
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Puts the form into edit mode for an existing client. The ID box is locked because the ID is
    ''' the record key. Save is turned off and Update is enabled only when the session grants update
    ''' permission. Any exception is swallowed, so the control states can be left partly set.
    ''' </summary>
    Private Sub SetGridEditMode()
        Try
            txtCliID.Enabled = False
            txtCliCo.Focus()
            Session("MainImageCover") = False
            lnkClone.Enabled = Session("AllowAddNew_Client")
            lnkCancel.Enabled = True
            lnkSave.Enabled = False
            cmdContact.Enabled = True
            LnkContact.Enabled = True
            lnkUpdate.Enabled = Session("AllowUpdate_Client")
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Wires the client-side behaviour just before rendering, so the attributes reflect this
    ''' postback's final state. The contact popups are attached only while Update is enabled, and
    ''' the client ID is escaped for the URL before it is embedded.
    ''' </summary>
    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        fp_ControlAttributes()
        fp_ControlAttributesClientGeneral()
        fp_ControlAttributesClientDetails()
        If lnkUpdate.Enabled = True Then
            cmdContact.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../Client/ClientContact.aspx?cliID=" & HttpUtility.JavaScriptStringEncode(Uri.EscapeDataString(txtCliID.Text)) & "','ClientContact','status=0,top=40,left=70,toolbar=0,height=650,scrollbars=1,resizable=0,width=960');Nwnd.focus();return false;")
            LnkContact.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../Client/ClientContact.aspx?cliID=" & HttpUtility.JavaScriptStringEncode(Uri.EscapeDataString(txtCliID.Text)) & "','ClientContact','status=0,top=40,left=70,toolbar=0,height=650,scrollbars=1,resizable=0,width=960');Nwnd.focus();return false;")
            lblAdditionalcontacts.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../Client/ClientContact.aspx?cliID=" & Server.UrlEncode(txtCliID.Text) & "','ClientContact','status=0,top=40,left=70,toolbar=0,height=850,scrollbars=1,resizable=0,width=980');Nwnd.focus();return false;")
        Else
            cmdContact.Attributes.Remove("onclick")
            LnkContact.Attributes.Remove("onclick")
            lblAdditionalcontacts.Attributes.Remove("onclick")
        End If

        ' Each file box calls chkAutoChk with its matching checkbox on focus and on blur. The
        ' pairs must stay matched: MI, Stat, Joint and Inv.
        txtMIFile.Attributes.Add("onfocus", "javascript:chkAutoChk(this,chkMIType)")
        txtMIFile.Attributes.Add("onblur", "javascript:chkAutoChk(this,chkMIType)")
        txtStatFile.Attributes.Add("onfocus", "javascript:chkAutoChk(this,chkStatType)")
        txtStatFile.Attributes.Add("onblur", "javascript:chkAutoChk(this,chkStatType)")
        txtJointFile.Attributes.Add("onfocus", "javascript:chkAutoChk(this,chkJointType)")
        txtJointFile.Attributes.Add("onblur", "javascript:chkAutoChk(this,chkJointType)")
        txtInvFile.Attributes.Add("onfocus", "javascript:chkAutoChk(this,chkInvType)")
        txtInvFile.Attributes.Add("onblur", "javascript:chkAutoChk(this,chkInvType)")

        ' Custom fields are rebuilt and rendered on every request, so they appear even after
        ' postbacks that never touched them.
        objCustomUIClient.CreateCustomList(False)
        objCustomUIClient.RenderCustomFields("")
        ' When the Tasks button is disabled, its link twin loses its click script as well, so both
        ' behave alike.
        If cmdTasks.Enabled = False Then
            lnkTasks.Attributes.Remove("onclick")
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Shows or hides the add-project panel to match the checkbox and moves the checkbox to match.
    ''' When the box is checked, a project code is suggested from the client ID, but only if no code
    ''' has been typed yet.
    ''' </summary>
    Protected Sub chkAutoAdd_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAutoAdd.CheckedChanged
        If chkAutoAdd.Checked Then
            chkAutoAdd.Style.Add("top", "19px")
            pnlAddNewProj.Style.Add("top", "42px")
            pnlAddNewProj.Visible = True
        Else
            chkAutoAdd.Style.Add("top", "61px")
            pnlAddNewProj.Visible = False
        End If
        ' The layout above has already been applied when this check fails, so it is reset
        ' along with the checkbox.
        If Session("AllowAddNew_ProjthroClient") = False Then
            Page.ClientScript.RegisterStartupScript(GetType(Client_Edit), "Alert Message", "<script language=Javascript>" & _
                                                        "BRINOMEXShowModalAlert('" & Session("Client_CustomLabel") & _
                                                            "','You do not have Permission to Add new " & Session("gs_Project_CusLabels_0") & "'); </script>")
            chkAutoAdd.Checked = False
            chkAutoAdd.Style.Add("top", "61px")
            pnlAddNewProj.Visible = False
            Exit Sub
        End If

        Try
            If chkAutoAdd.Checked Then
                If txtCliID.Text.Trim.Length > 0 Then
                    If txtProjCode.Text.Trim.Length = 0 Then
                        Dim ProjectCode As String = ""
                        ' The client ID is the starting project code. fp_CheckDuplicateProject may
                        ' change it ByRef to a unique variant before it goes into the box.
                        ProjectCode = txtCliID.Text.Trim
                        txtProjCode.Text = ""
                        fp_CheckDuplicateProject(ProjectCode, txtProjPhase.Text.Trim)
                        txtProjCode.Text = ProjectCode
                    End If
                    txtProjCode.Focus()
                Else
                    ' With no client ID there is nothing to base a project code on, so both
                    ' project fields are cleared and focus returns to the ID box.
                    txtProjCode.Text = ""
                    txtProjPhase.Text = ""
                    txtCliID.Focus()
                End If
            Else
                txtProjCode.Text = ""
                txtProjPhase.Text = ""
                If txtCliID.Text = "" Then
                    txtCliID.Focus()
                Else
                    chkAutoAdd.Focus()
                End If

            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Finds a project code that is not yet used with the given phase. IDs are checked as
    ''' code:phase, and a counter is appended to the code until the count query returns zero. For
    ''' example, with code ACME and phase 01, it tries ACME:01, then ACME1:01, then ACME2:01. The
    ''' first free code is written back through strProjectCode. If a query throws, the error is
    ''' swallowed and the code stays as passed in.
    ''' </summary>
    Private Sub fp_CheckDuplicateProject(ByRef strProjectCode As String, ByVal strProjPhase As String)
        Try
            Dim iProjectExists As Int16
            Dim iCount As Int32
            Dim tempProjcode As String = strProjectCode
            Do
                ' Single quotes are doubled before the ID is placed in the SQL literal. The scalar
                ' is read as a Double and rounded into the Int16 count.
                iProjectExists = System.Math.Round(gf_ExecuteQueryScalar("SELECT Count(ProjectID) FROM Project WHERE projectID='" & Trim(tempProjcode & ":" & strProjPhase).Replace("'", "''") & "'", Session("cnGlobal"), "Double"))
                If iProjectExists > 0 Then
                    iCount = iCount + 1
                    tempProjcode = strProjectCode & iCount.ToString
                Else
                    Exit Do
                End If
            Loop
            strProjectCode = tempProjcode
        Catch ex As Exception
        End Try
    End Sub
    Protected Sub Linkbutton1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Linkbutton1.Click
        fp_PrintAccountTabReport()
    End Sub

    ''' <summary>
    ''' Runs after the Update link is clicked. It follows the same steps as Save, but updates the
    ''' existing record and does not touch the opener window.
    ''' </summary>
    Protected Sub lnkUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkUpdate.Click
        fp_Update()
        fp_HideShowControls()
        txtBufferState.Value = "0"
    End Sub
    Protected Sub LnkContact_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LnkContact.Click
        Response.Redirect("ClientContact.aspx")
    End Sub

    ''' <summary>
    ''' Cancels the current edit, then stores the active-only choice as the per-user setting
    ''' SHOW_ACTIVE_CLIENT.
    ''' </summary>
    Protected Sub chk_Status_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chk_Status.CheckedChanged
        fp_CancelCP()
        If chk_Status.Checked Then
            '' 0=Hide,1=Show
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_ACTIVE_CLIENT", "1", True, UCase(Session("gs_UserID")), False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_ACTIVE_CLIENT", "0", True, UCase(Session("gs_UserID")), False)
        End If

    End Sub

    Protected Sub lnkAttachFiles_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAttachFiles.Click
        fp_AttachFiles()
    End Sub
    ''' <summary>
    ''' Opens the file-attachment popup for this client, tagged with the Client entry type. Nothing
    ''' opens while the ID box is empty. The window features come from the session value
    ''' FileLinkingWindowsOpenParams.
    ''' </summary>
    Private Sub fp_AttachFiles()
        Dim ClientID As String = txtCliID.Text.Trim
        Dim str As String = ""
        str = "<script language=Javascript> var Wnd=window.open('../FileAttach/FileAttach.aspx?ID=" & Uri.EscapeDataString(ClientID)

        str = str & "&Type=" & FileAttachmentEntryType.Client & "'"

        If ClientID <> "" Then
            ClientScript.RegisterClientScriptBlock(GetType(Client_Edit), "MyWin", (str & ",'FileAttach'," & Session("FileLinkingWindowsOpenParams") & ");Wnd.focus()</script>"))
        End If
    End Sub

    ''' <summary>
    ''' Clears ReturnURL, then opens the employee filter window. The chosen value goes into
    ''' txtMangr. The project filter below works the same way but targets txtcProjectID.
    ''' </summary>
    Protected Sub FilterEmpVen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FilterEmpVen.Click
        Session("ReturnURL") = ""
        gp_OpenFilterWindow("Employee", Me.Page, "txtMangr")
    End Sub
    Protected Sub FilterProject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FilterProject.Click
        Session("ReturnURL") = ""
        gp_OpenFilterWindow("Project", Me.Page, "txtcProjectID")
    End Sub

    ''' <summary>
    ''' Moves to the next client in the session Hashtable. rowIndex is raised first, then checked
    ''' against the count. For example, with 5 clients, going from 3 to 4 loads key CliID4 and
    ''' disables Next, because 4 &gt;= 5 - 1. A further click makes 5, which is not below 5, so Next
    ''' is disabled and rowIndex goes back to 4.
    ''' </summary>
    Protected Sub lnkNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkNext.Click
        lnkPrevious.Enabled = True

        Me.ViewState.Item("rowIndex") = Me.ViewState.Item("rowIndex") + 1
        Try
            ' The Hashtable is used only when the session entry is present. A missing entry makes
            ' ToString throw, and the empty Catch then skips the rest, including the notes count.
            If Session("hashtblCliIDS").ToString <> "" Then
                If Me.ViewState.Item("rowIndex") < CType(Session("hashtblCliIDS"), System.Collections.Hashtable).Count Then
                    gridClient_EitIndexChanged(CType(Session("hashtblCliIDS"), System.Collections.Hashtable).Item("CliID" & Me.ViewState.Item("rowIndex")))
                    If Me.ViewState.Item("rowIndex") >= CType(Session("hashtblCliIDS"), System.Collections.Hashtable).Count - 1 Then
                        lnkNext.Enabled = False
                    End If
                Else
                    lnkNext.Enabled = False
                    Me.ViewState.Item("rowIndex") = Me.ViewState.Item("rowIndex") - 1
                End If
            End If
            Me.ViewState.Item("RowIndexForSelection") = CInt(Me.ViewState.Item("RowIndexForSelection")) + 1

            ' Refreshes the notes count for whichever client is now shown in txtCliID.
            Me.ViewState.Item("NotesTextClient") = gf_GetNotesCount(txtCliID.Text, enTables.Clients)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors lnkNext_Click. rowIndex is lowered and the client at key CliID &amp; rowIndex is
    ''' loaded. Previous is disabled at index 0, and an index below 0 is clamped back to 0.
    ''' </summary>
    Protected Sub lnkPrevious_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkPrevious.Click
        lnkNext.Enabled = True

        Me.ViewState.Item("rowIndex") = Me.ViewState.Item("rowIndex") - 1
        Try
            If Session("hashtblCliIDS").ToString <> "" Then
                If Me.ViewState.Item("rowIndex") >= 0 Then
                    gridClient_EitIndexChanged(CType(Session("hashtblCliIDS"), System.Collections.Hashtable).Item("CliID" & Me.ViewState.Item("rowIndex")))
                    If Me.ViewState.Item("rowIndex") = 0 Then
                        lnkPrevious.Enabled = False
                    End If
                Else
                    lnkPrevious.Enabled = False
                    Me.ViewState.Item("rowIndex") = 0
                End If
            End If
            Me.ViewState.Item("RowIndexForSelection") = CInt(Me.ViewState.Item("RowIndexForSelection")) - 1
            Me.ViewState.Item("NotesTextClient") = gf_GetNotesCount(txtCliID.Text, enTables.Clients)
        Catch ex As Exception
        End Try
    End Sub
    Protected Sub cmdViewTasks_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdViewTasks.Click
        fp_RedirecttoToDo()
    End Sub
    Protected Sub lnkViewTasks_Click(sender As Object, e As EventArgs) Handles lnkViewTasks.Click
        fp_RedirecttoToDo()
    End Sub
    ''' <summary>
    ''' Opens the task list only for users with View permission on to-do tasks. The session client
    ''' ID is joined with an empty string so that a missing value becomes empty text. The current
    ''' client ID is passed as the linked record, with entry type Client.
    ''' </summary>
    Private Sub fp_RedirecttoToDo()
        If gf_GetSingleSecuritySetting(SecurityModuleID.ToDoTasks, SecurityModuleFunctionsCheck.View) = True Then
            Response.Redirect("../ToDo/Tasks.aspx?ClientID=" & Uri.EscapeDataString(Session("cClientID") & "") & "&pParticularLinkedRecordID=" & Uri.EscapeDataString(txtCliID.Text) & "&EntryType=" & enTasksEntryType.Client)
        Else
            Alert.Show("You need a higher level of permissions to access this feature.", "", False, "", Me.Page.Title)
        End If
    End Sub

    ''' <summary>
    ''' Reuses the image button's handler. It passes Nothing for both arguments, which
    ''' cmdTasks_Click does not read.
    ''' </summary>
    Protected Sub lnkTasks_Click(sender As Object, e As EventArgs) Handles lnkTasks.Click
        cmdTasks_Click(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Only checks Create permission on tasks and warns when it is missing. Nothing else is done
    ''' here when permission is granted.
    ''' </summary>
    Protected Sub cmdTasks_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdTasks.Click
        If gf_GetSingleSecuritySetting(SecurityModuleID.ToDoTasks, SecurityModuleFunctionsCheck.Create) = False Then
            Alert.Show("You need a higher level of permissions to access this feature.", "", False, "", Me.Page.Title)
        End If
    End Sub

    '-----------------------------------------------------------------------------------------------------------------------------
    Public Sub fp_fillAdditionalContacts()
        ' Loads the ID and first and last names of every contact row for the current client.
        ' Quotes in the ID are doubled for the SQL literal.
        Dim strSQL As String = "SELECT Clientcontact.CliConID,Clientcontact.CliconFName,Clientcontact.CliConLName FROM Clientcontact Where ClientID='" & txtCliID.Text.Replace("'", "''") & "'"
        dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), strSQL, 0, 0, 0, True)
        gridAdditionalContacts.DataSource = dt
        gridAdditionalContacts.DataBind()
        ' The "no contacts" label shows when the table is Nothing or has no rows.
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            lblNoAdditionalContacts.Visible = False
        Else
            lblNoAdditionalContacts.Visible = True
        End If
    End Sub

    '-----------------------------------------------------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------------------------------
    Private Sub fp_PrintReport(ByVal reportName As String)
        ' reportName begins with a backslash, so it is joined directly onto the session's
        ' ReportsPath.
        Dim sReportPath As String = Session("ReportsPath") & reportName
        Dim sFilter As String = ""
        ' With the active-only box checked, the report's selection formula keeps clients whose
        ' status is Active or Main. Otherwise it runs with no filter.
        If chk_Status.Checked Then
            sFilter = "({Client.Status}='Active' OR {Client.Status}='Main')"
        End If
        gp_PrintReportWithFilters(sReportPath, sFilter, Nothing, Nothing)
    End Sub
    Private Sub lnkPrintClientDetailList_Click(sender As Object, e As EventArgs) Handles lnkPrintClientDetailList.Click
        fp_PrintReport("\Client\Client List(detail).rpt")
    End Sub
    Private Sub lnkPrintClientList_Click(sender As Object, e As EventArgs) Handles lnkPrintClientList.Click
        fp_PrintReport("\Client\Client List.rpt")
    End Sub
    Private Sub lnkPrintClientWorkInHand_Click(sender As Object, e As EventArgs) Handles lnkPrintClientWorkInHand.Click
        fp_PrintReport("\Billing\Work In Hand By Client(dd).rpt")
    End Sub
    Private Sub lnkPrintClientInvRegister_Click(sender As Object, e As EventArgs) Handles lnkPrintClientInvRegister.Click
        fp_PrintReport("\Billing\Invoice Register by Client-Master Project.rpt")
    End Sub
    Private Sub lnkPrintClientGraphServices_Click(sender As Object, e As EventArgs) Handles lnkPrintClientGraphServices.Click
        fp_PrintReport("\Billing\Graph Services By Client.rpt")
    End Sub
    Private Sub lnkPrintClientTranDetails_Click(sender As Object, e As EventArgs) Handles lnkPrintClientTranDetails.Click
        fp_PrintReport("\Client\Client Transaction Details.rpt")
    End Sub
    Private Sub lnkPrintClientRetainerStatus_Click(sender As Object, e As EventArgs) Handles lnkPrintClientRetainerStatus.Click
        fp_PrintReport("\Payment\Retainer status by client.rpt")
    End Sub
    Private Sub lnkPrintClientTESummary_Click(sender As Object, e As EventArgs) Handles lnkPrintClientTESummary.Click
        fp_PrintReport("\TimeExpense\Time & Expense Summarized By Client(dd).rpt")
    End Sub
    '-----------------------------------------------------------------------------------------------------------------------------
    Private Sub chkFilters_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilters.CheckedChanged
        ' Stores the switch as the text "True" or "False" under FILTER_SWITCH_CLIENT for the
        ' current user.
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "FILTER_SWITCH_CLIENT", chkFilters.Checked.ToString, True, Session("gs_UserID").ToString, False)
    End Sub

    '-----------------------------------------------------------------------------------------------------------------------------
    Private Sub fp_SetChangedFieldFlags()
        Dim dtchnagedClient As DataTable = Nothing
        Dim strChanged As String = ""
        Dim UID As String
        Dim AfterUpdateValue, beforeUpdateValue As String

        strChanged = "SELECT * FROM Client WHERE ClientID = '" & Replace(Session("cClientID") & "", "'", "''") & "';"
        dtchnagedClient = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strChanged, True)

        dt_ClientBeforeChanges = Me.ViewState("dt_ClientBeforeChanges")
        UID = "|"
        fs_AutomaticPJNote = ""

        If IsNothing(dtchnagedClient) = False Then
            For icount As Integer = 0 To dtchnagedClient.Columns.Count - 1
                If dt_ClientBeforeChanges Is Nothing Then Exit For
                beforeUpdateValue = dt_ClientBeforeChanges.Rows(0).Item(icount).ToString

                AfterUpdateValue = dtchnagedClient.Rows(0).Item(icount).ToString

                ' CompareTo returns a non-zero value when the strings differ, and VB treats any
                ' non-zero value as True here.
                If beforeUpdateValue.CompareTo(AfterUpdateValue) Then
                    UID = UID & dtchnagedClient.Columns(icount).ColumnName & "|"
                    Select Case dtchnagedClient.Columns(icount).ColumnName.ToUpper
                        Case "CLIENTID"
                            ' A changed ClientID stops the scan, so no later column is added to
                            ' the note.
                            If AfterUpdateValue <> beforeUpdateValue Then Exit For
                        Case "CLIENTCOMPANY"
                            fs_AutomaticPJNote = fs_AutomaticPJNote & " Company Name from " & beforeUpdateValue & " to " & AfterUpdateValue & "."
                        Case "CLIENTLNAME"
                            fs_AutomaticPJNote = fs_AutomaticPJNote & " Last Name from " & beforeUpdateValue & " to " & AfterUpdateValue & "."
                        Case "CLIENTFNAME"
                            fs_AutomaticPJNote = fs_AutomaticPJNote & " First Name from " & beforeUpdateValue & " to " & AfterUpdateValue & "."
                        Case "STATUS"
                            fs_AutomaticPJNote = fs_AutomaticPJNote & " Status from " & beforeUpdateValue & " to " & AfterUpdateValue & "."
                        Case "EMPLOYEEID"
                            fs_AutomaticPJNote = fs_AutomaticPJNote & " Manager from " & beforeUpdateValue & " to " & AfterUpdateValue & "."
                    End Select
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Sets the session flag AllowAddNew_ProjthroClient from the user's project security string.
    ''' The flag defaults to True, and every one of the 17 array slots starts at 1. The supervisor
    ''' account and users with security off keep those defaults.
    ''' </summary>
    Private Sub fp_GetProjectSecurity(ByVal UID As String)
        Dim iCount As Int16
        Dim ArrFormSec(16) As Byte
        Dim sProjSec As String
        Dim iArr As Int16

        Try
            Session("AllowAddNew_ProjthroClient") = True
            For iCount = 0 To ArrFormSec.Length - 1
                ArrFormSec(iCount) = "1"
            Next

            'Data security for the user is taken from the variable gb_securityOn 
            If Session("gb_SecurityOn") = True And Not Session("gs_UserID").ToString.ToUpper = "SUPERVISOR" Then

                sProjSec = gf_GetSecuritySettings(SetSecurity.Project, UID, Session("cnGlobal"), True, False)
                ' Empty slots between pipes are filled with 1. Each Replace pass skips pairs that
                ' overlap, so "|||" becomes "|1||" on the first pass and needs the next pass to
                ' finish.
                sProjSec = sProjSec.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

                ' Drops the first and last characters, which are taken to be pipes. Every second
                ' character after that is one flag digit. For example, "|1|0|1|0|" becomes
                ' "1|0|1|0", which reads the flags 1, 0, 1 and 0.
                If Left(sProjSec, 1) = "|" Then sProjSec = Mid(sProjSec, 2, sProjSec.Length - 2)
                For iCount = 0 To Len(Trim(sProjSec)) - 1 Step 2
                    Try
                        ArrFormSec(iArr) = "1"
                    Catch

                    End Try

                    Try
                        ' A character that is not a digit fails CByte and leaves the slot at 1.
                        ' Flags past slot 16 fall out of range and are ignored.
                        ArrFormSec(iArr) = CByte(sProjSec.Substring(iCount, 1))
                    Catch

                    End Try
                    iArr = iArr + 1
                Next

                ' Slot 3 holds the project-add permission. A 0 there blocks adding projects from
                ' the client page.
                If ArrFormSec(3) = 0 Then   'Project Add Permission
                    Session("AllowAddNew_ProjthroClient") = False
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
