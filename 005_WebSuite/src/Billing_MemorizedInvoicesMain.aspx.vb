Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web
Imports System.Web.UI.WebControls

Partial Class Billing_MemorizedInvoicesMain
    Inherits BasePage


    ''' <summary>
    ''' Both guards stop the response with Response.End, so nothing below them runs for an expired
    ''' session or a user without the memorized-invoice right. The first-load block then does all
    ''' the setup, and postbacks only refresh the date-picker pattern at the end.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' Session("ID") holds the session ID stored earlier in the session. When it differs from
        ' the current SessionID, the session is treated as expired and only the time-out message
        ' is written.
        If (Session("ID") <> Session.SessionID) Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        If Session("MainSecurity_MemorizedInvoice") = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If
        gp_AddGlobalClientVar(Me.Page)    'load the global variables at client 
        ' Setup runs only on the first request. On postbacks the controls keep their values
        ' through view state.
        If Page.IsPostBack = False Then
            ' fill current memorized invoice settings
            fp_GetMemorizedInvSettings()
            ' Security must be read before it is applied and before any grid binding.
            ' fp_ImplementSecurities and gridMI_ItemDataBound both read the giMemInv_* flags that
            ' fp_getUserSecurity places in ViewState.
            fp_getUserSecurity()                                                       ' get security
            fp_ImplementSecurities()                                                   ' implement security

            ' Both date boxes default to today in the current culture's format. This gives the
            ' CType(…, Date) conversions in the save, update and selection routines a parseable
            ' value.
            txtStartDate.Text = System.DateTime.Now.Date
            txtEndDate.Text = System.DateTime.Now.Date

            ' Columns 2 and 3 show the project ID and client ID placed by fp_FillGrid, labelled
            ' from the session's custom labels. In check or bill mode, ChangeGridColumns renames
            ' them again.
            gridMI.Columns(2).HeaderText = Session("gs_Project_CusLabels_0") & " ID"
            gridMI.Columns(3).HeaderText = Session("Client_CustomLabel") & " ID"

            ' fp_FillEmployeeID stores the employee table in Session("MemoInvoiceTableAjax"). That
            ' is the name the employee boxes pass to GetItems in Page_PreRender.
            fp_FillEmployeeID()          'fill the employee 
            ' Any CalledFrom value opens straight into the edit panel. Without it, the page shows
            ' the list of memorized transactions that are neither checks nor vendor bills.
            If Not Request.QueryString("CalledFrom") Is Nothing Then                   'called from Project Edit
                fp_fillEditPanel()
            Else
                fp_FillGrid()                                                          'fill range grid
                fp_HideShowControls("HIDE_EDIT_PANEL")
            End If
        End If
        ' The current date to be used for DatePicker
        currentDateString.Value = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower

        ' A short pattern such as M/d/yyyy becomes m/d/yyyy after lowercasing, then m/d/yy here.
        ' That result is the value handed to the client-side date picker.
        currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")      'bug 20534-25239

    End Sub


    ''' <summary>
    ''' Reads the TURN_OFF_AUTOCOMPLETE setting for the current user, with "0" as the default, and
    ''' caches it as a Boolean once per session. A failure is swallowed and leaves the session value
    ''' empty, so the read is tried again on the next first load.
    ''' </summary>
    Private Sub fp_GetMemorizedInvSettings()

        Try
            If Session("TURN_OFF_AUTOCOMPLETE") Is Nothing Then
                Session("TURN_OFF_AUTOCOMPLETE") = CBool(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "TURN_OFF_AUTOCOMPLETE", "0", True, Session("gs_UserID").ToUpper, False))
            End If
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Loads the selected grid row into the edit panel by cell position, so these indexes must stay
    ''' in step with the grid's column order. Cell 0 is the RecurringID used by update, 10 and 11
    ''' are RecurOption and RecurValue, 13 is TransactionOption, 14 holds the joined invoice-number
    ''' parts and 19 the record type. fp_fillEditPanel also calls this directly with Nothing
    ''' arguments after binding.
    ''' </summary>
    Protected Sub gridMI_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles gridMI.SelectedIndexChanged
        Dim arrTemp() As String                                                        ' array to split the Prefix & suffix

        ' Fill edit Panel Controls With Selected Item

        If gridMI.SelectedItem.Cells(19).Text = "2" Then
            txtInvoice.Text = gridMI.SelectedItem.Cells(2).Text
            lblInvoice.Text = Session("gs_Project_CusLabels_0") & " ID:"
            pnlNotifySettings.Enabled = False
            chkProcessAsDraft.Enabled = True
        Else
            ' Other types show the invoice number from cell 1, decoded from the grid's HTML text.
            ' Type 1 (shown as a retainer) locks both release options.
            txtInvoice.Text = gf_CleanedHTMLDecode(gridMI.SelectedItem.Cells(1).Text)
            lblInvoice.Text = "Invoice:"
            pnlNotifySettings.Enabled = True
            chkProcessAsDraft.Enabled = False
            chkReleaseTime.Enabled = True
            chkReleaseExpenses.Enabled = True
            If gridMI.SelectedItem.Cells(19).Text = "1" Then
                chkReleaseTime.Enabled = False
                chkReleaseExpenses.Enabled = False
            End If
        End If
        txtName.Text = gridMI.SelectedItem.Cells(4).Text
        ddFrequency.SelectedValue = gridMI.SelectedItem.Cells(5).Text
        ' An empty DataGrid cell renders as &nbsp;. Both that and an empty string count as no
        ' start date and fall back to today.
        If gridMI.SelectedItem.Cells(6).Text <> "" And gridMI.SelectedItem.Cells(6).Text <> "&nbsp;" Then
            Dim ndate As Date = CType(gridMI.SelectedItem.Cells(6).Text, Date)
            txtStartDate.Text = ndate
        Else
            txtStartDate.Text = System.DateTime.Now.Date
        End If

        ' The inactive state comes from the template checkbox in the row, not from a text cell.
        chkInactive.Checked = DirectCast(gridMI.SelectedItem.FindControl("chkGridInactive"), CheckBox).Checked

        ' A value of 1 matches AlertType 1, which the save routines write for the "processed by"
        ' option. The single employee ID in cell 12 then goes to that box; otherwise it goes to
        ' the notify box, and the other box is cleared.
        If (gridMI.SelectedItem.Cells(22).Text = "1") Then 'processedbyMemEmps
            optAutomaticallyProcess.Checked = False
            optProcessedBy.Checked = True
            txtProcessedByEmp.Text = gridMI.SelectedItem.Cells(12).Text
            txtInformToEmp.Text = ""
        Else
            optProcessedBy.Checked = False
            optAutomaticallyProcess.Checked = True
            txtInformToEmp.Text = gridMI.SelectedItem.Cells(12).Text
            txtProcessedByEmp.Text = ""
        End If

        ' &nbsp; is the grid's rendering of an empty description, so it becomes an empty box.
        txtDescription.Text = IIf(gridMI.SelectedItem.Cells(9).Text = "&nbsp;", "", gridMI.SelectedItem.Cells(9).Text)
        ' All three expiry options are cleared first so exactly one ends up checked. RecurOption 1
        ' is never expires, 2 is an end date stored as an OLE Automation date number, and anything
        ' else is a repeat span stored as a number of days.
        optRepeat.Checked = False
        optNeverExpires.Checked = False
        optEndDate.Checked = False
        If gridMI.SelectedItem.Cells(10).Text = "1" Then
            optNeverExpires.Checked = True
        ElseIf gridMI.SelectedItem.Cells(10).Text = "2" Then
            optEndDate.Checked = True
            If gridMI.SelectedItem.Cells(11).Text <> "" And gridMI.SelectedItem.Cells(11).Text <> "&nbsp;" Then
                ' This matches the save and update routines, which write the end date with
                ' ToOADate.
                Dim ndate As Date = System.DateTime.FromOADate(CType(gridMI.SelectedItem.Cells(11).Text, Double))
                txtEndDate.Text = ndate
            Else
                txtEndDate.Text = System.DateTime.Now.Date
            End If
        Else
            ' The stored day span is turned back into a count of periods. Weekly: 21 stored days
            ' give 21 / 7 = 3. Month frequencies add the days to the start date and count month
            ' boundaries crossed, so any two-month span of 59 to 62 days reads back as 2.
            optRepeat.Checked = True
            Dim repeatVal = gridMI.SelectedItem.Cells(11).Text
            ' The start date is rebuilt from its day, month and year through
            ' gf_ConvertDateToString, as the save routines do. Both directions therefore measure
            ' from the same date.
            Dim strOrigDate As String = CType(txtStartDate.Text, Date).Day
            Dim StartDate As Date = gf_ConvertDateToString(strOrigDate, CType(txtStartDate.Text, Date).Month, CType(txtStartDate.Text, Date).Year)
            Select Case ddFrequency.SelectedValue.ToUpper
                Case "WEEKLY"
                    Dim tempDate As Date = StartDate.AddDays(CInt(repeatVal))
                    ' The division yields a Double. It is whole when the day count is a multiple
                    ' of 7, which is how the save routines write weekly spans.
                    repeatVal = DateDiff(DateInterval.Day, StartDate, tempDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) / 7
                Case "BIWEEKLY"
                    Dim tempDate As Date = StartDate.AddDays(CInt(repeatVal))
                    repeatVal = DateDiff(DateInterval.Day, StartDate, tempDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) / 14
                Case "SEMIMONTHLY"
                    Dim tempDate As Date = StartDate.AddDays(CInt(repeatVal))
                    repeatVal = DateDiff(DateInterval.Day, StartDate, tempDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) / 15
                Case "MONTHLY"
                    Dim tempDate As Date = StartDate.AddDays(CInt(repeatVal))
                    repeatVal = DateDiff(DateInterval.Month, StartDate, tempDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                Case "BIMONTHLY"
                    Dim tempDate As Date = StartDate.AddDays(CInt(repeatVal))
                    repeatVal = DateDiff(DateInterval.Month, StartDate, tempDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) / 2
                Case "QUARTERLY"
                    Dim tempDate As Date = StartDate.AddDays(CInt(repeatVal))
                    repeatVal = DateDiff(DateInterval.Month, StartDate, tempDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) / 3
                Case "SEMI-ANNUALLY"
                    Dim tempDate As Date = StartDate.AddDays(CInt(repeatVal))
                    repeatVal = DateDiff(DateInterval.Month, StartDate, tempDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) / 6
                Case "ANNUALLY"
                    Dim tempDate As Date = StartDate.AddDays(CInt(repeatVal))
                    ' DateInterval.Year counts calendar-year boundaries crossed, so 365 or 366
                    ' days from the start read back as 1.
                    repeatVal = DateDiff(DateInterval.Year, StartDate, tempDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
            End Select
            txtRepeat.Text = repeatVal
        End If
        ' TransactionOption packs three choices into one number. The base is 1 for the next
        ' invoice number or 2 for a custom number, plus 3 when time is released and plus 6 when
        ' expenses are released. So 1, 4, 7 and 10 share the next-number base; for example 10 = 1
        ' + 3 + 6.
        If gridMI.SelectedItem.Cells(13).Text = "1" Or gridMI.SelectedItem.Cells(13).Text = "4" Or _
                    gridMI.SelectedItem.Cells(13).Text = "7" Or gridMI.SelectedItem.Cells(13).Text = "10" Then
            optCustomInvoiceNo.Checked = False
            optNextInvoiceNo.Checked = True
        Else
            optNextInvoiceNo.Checked = False
            optCustomInvoiceNo.Checked = True
        End If
        ' 4, 5, 10 and 11 are exactly the sums that include the +3 for released time.
        If gridMI.SelectedItem.Cells(13).Text = "4" Or gridMI.SelectedItem.Cells(13).Text = "5" Or _
                    gridMI.SelectedItem.Cells(13).Text = "10" Or gridMI.SelectedItem.Cells(13).Text = "11" Then
            chkReleaseTime.Checked = True
        Else
            chkReleaseTime.Checked = False
        End If
        ' 7, 8, 10 and 11 include the +6 for released expenses. For example, 11 = 2 + 3 + 6 is a
        ' custom number with both released.
        If gridMI.SelectedItem.Cells(13).Text = "7" Or gridMI.SelectedItem.Cells(13).Text = "8" Or _
                    gridMI.SelectedItem.Cells(13).Text = "10" Or gridMI.SelectedItem.Cells(13).Text = "11" Then
            chkReleaseExpenses.Checked = True
        Else
            chkReleaseExpenses.Checked = False
        End If

        txtPrefix.Text = gridMI.SelectedItem.Cells(14).Text
        ReDim arrTemp(3)
        ' NextInvNo is stored as prefix, last number and suffix joined by Chr(254), as the save
        ' routines write it. The value needs two separators, because reading part 1 or 2 from a
        ' shorter split throws.
        arrTemp = (gridMI.SelectedItem.Cells(14).Text.ToString).Split(Chr(254))                   ' split Prefix and suffix
        txtPrefix.Text = arrTemp(0)
        txtLastInvoiceNo.Text = arrTemp(1)
        txtSuffix.Text = arrTemp(2)
        ' The memo box is only replaced when the cell is not empty. An empty memo leaves whatever
        ' text the box already held.
        If gridMI.SelectedItem.Cells(15).Text <> "&nbsp;" Then
            txtMemo.Text = CRTF2Text(gridMI.SelectedItem.Cells(15).Text)
        End If
        chkUseMemo.Checked = CBool(gridMI.SelectedItem.Cells(20).Text)
        txtAmount.Text = Format(gf_CleanedHTMLDecode(gridMI.SelectedItem.Cells(21).Text), "Currency")
        chkProcessAsDraft.Checked = CBool(gridMI.SelectedItem.Cells(25).Text)


        ' When the page was opened from another screen, the check or bill captions are reapplied
        ' from ViewState("CalledFrom"). A missing value becomes an empty string there and changes
        ' nothing.
        If Not Request.QueryString("CalledFrom") Is Nothing Then

            Enable_DisableElements(CStr(ViewState("CalledFrom")))
        End If
        fp_HideShowControls("HIDE_GRID")

        ' An existing record is changed only through Update. Hiding Save keeps the loaded schedule
        ' from being inserted a second time.
        lnkSave.Visible = False


    End Sub

    ''' <summary>
    ''' Runs for each row as fp_FillGrid binds. Only item, alternating, selected and edit rows are
    ''' handled, so header and footer rows are skipped.
    ''' </summary>
    Protected Sub gridMI_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridMI.ItemDataBound
        If (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.EditItem Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem) Then 'check the grid item type

            ' The type icon follows cell 19 (BQTableID): 0 is a manual invoice, 1 a retainer, 3 a
            ' vendor bill and 4 a check. Any other value, including the 2 written for projects,
            ' shows the project icon.
            If e.Item.Cells(19).Text.Trim = "0" Then
                DirectCast(e.Item.FindControl("imgType"), Image).ImageUrl = "../Theme/CustomImages/ManualInvoice.png"
                DirectCast(e.Item.FindControl("imgType"), Image).ToolTip = "Manual Invoice"
            ElseIf e.Item.Cells(19).Text.Trim = "1" Then
                DirectCast(e.Item.FindControl("imgType"), Image).ImageUrl = "../Theme/CustomImages/Retainer.png"
                DirectCast(e.Item.FindControl("imgType"), Image).ToolTip = "Retainer Invoice"
            ElseIf e.Item.Cells(19).Text.Trim = "3" Then
                DirectCast(e.Item.FindControl("imgType"), Image).ImageUrl = "../Theme/CustomImages/VendorBills.png"
                DirectCast(e.Item.FindControl("imgType"), Image).ToolTip = "Bill"
            ElseIf e.Item.Cells(19).Text.Trim = "4" Then
                DirectCast(e.Item.FindControl("imgType"), Image).ImageUrl = "../Theme/CustomImages/WriteCheck.png"
                DirectCast(e.Item.FindControl("imgType"), Image).ToolTip = "Check"
            Else
                DirectCast(e.Item.FindControl("imgType"), Image).ImageUrl = "../Theme/CustomImages/project.png"
                DirectCast(e.Item.FindControl("imgType"), Image).ToolTip = Session("gs_Project_CusLabels_0")
            End If
            ' Edit and delete links follow the update and delete rights loaded by
            ' fp_getUserSecurity. This is why security is read before the first bind.
            DirectCast(e.Item.FindControl("imgEdit"), LinkButton).Enabled = ViewState("giMemInv_AllowUpdate")
            DirectCast(e.Item.FindControl("imgDeleteButton"), LinkButton).Enabled = ViewState("giMemInv_AllowDelete")
            ' When opened from a project, the row whose project ID column equals the
            ' TransactionInvNum query value is selected during binding. fp_fillEditPanel relies on
            ' that selection before calling gridMI_SelectedIndexChanged; if no row matches,
            ' nothing is selected.
            If Not Request.QueryString("CalledFrom") Is Nothing Then
                If Request.QueryString("CalledFrom") = "Project" Then
                    If e.Item.Cells(2).Text.Trim = Request.QueryString("TransactionInvNum") Then
                        gridMI.SelectedIndex = e.Item.ItemIndex
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Deletes the schedule whose GUID is in cell 0 of the clicked row. SQL Server takes the GUID
    ''' as a quoted '{…}' string, while the other provider uses the {guid {…}} literal. The message
    ''' and grid refresh happen only when at least one row was removed, and any exception is
    ''' swallowed.
    ''' </summary>
    Protected Sub gridMI_DeleteCommand(source As Object, e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridMI.DeleteCommand
        ' used to delete the memorized transaction record from database
        Dim strSQLString As String = ""
        Try
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                strSQLString = "DELETE FROM RecurringSchedules WHERE RecurringID ='{" & e.Item.Cells(0).Text.Trim & "}'"
            Else
                strSQLString = "DELETE FROM RecurringSchedules WHERE RecurringID ={guid {" & e.Item.Cells(0).Text.Trim & "}}"
            End If

            If gf_ExecuteQuery(Session("cnGlobal"), strSQLString) > 0 Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(Billing_MemorizedInvoicesMain), "Alert Message", "<script language=Javascript>" & _
                                                        "gf_DisplayUpdateAddMessage('Data Deleted Successfully.','MID')" & _
                                                        " ; </script>")
                fp_FillGrid()
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' With a CalledFrom value, this returns to the calling screen; for a project, the ID in the
    ''' invoice box is escaped into the redirect URL. Checks and bills reload the edit panel for the
    ''' same transaction instead. Without CalledFrom, the list view returns with freshly loaded
    ''' data.
    ''' </summary>
    Protected Sub lnkEditClose_Click(sender As Object, e As System.EventArgs) Handles lnkEditClose.Click
        If Not Request.QueryString("CalledFrom") Is Nothing Then

            If Request.QueryString("CalledFrom") = "MI" Then
                Response.Redirect("ManualInvoice.aspx") ' close this screen
            ElseIf Request.QueryString("CalledFrom") = "IR" Then
                Response.Redirect("InvReview.aspx")
            ElseIf Request.QueryString("CalledFrom") = "RH" Then
                Response.Redirect("..\Billing\RetainerHistory.aspx")
            ElseIf Request.QueryString("CalledFrom") = "Project" Then
                Response.Redirect("../Project/ProjectEdit.aspx?ProjectID=" + Uri.EscapeDataString(txtInvoice.Text.Trim))
            ElseIf Request.QueryString("CalledFrom") = "WriteChecks" Or Request.QueryString("CalledFrom") = "Bills" Then
                fp_fillEditPanel()
            End If
        Else
            fp_HideShowControls("HIDE_EDIT_PANEL")
            fp_FillGrid()
        End If
    End Sub

    ''' <summary>
    ''' Closing is done in the browser by the LogoutNavigator script. No server data is changed
    ''' here.
    ''' </summary>
    Protected Sub lnkClose_Click(sender As Object, e As System.EventArgs) Handles lnkClose.Click
        Page.ClientScript.RegisterClientScriptBlock(GetType(Billing_MemorizedInvoicesMain), "Alert Message", "<script language=Javascript> LogoutNavigator(); </script>")

    End Sub

    ''' <summary>
    ''' fp_SaveSchedule shows its own validation and success messages. The script registered
    ''' afterwards closes the browser window.
    ''' </summary>
    Protected Sub lnkSave_Click(sender As Object, e As System.EventArgs) Handles lnkSave.Click
        fp_SaveSchedule()
        Page.ClientScript.RegisterClientScriptBlock(GetType(Billing_MemorizedInvoicesMain), "Alert Message", "<script language=Javascript>  window.close(); </script>")


    End Sub

    Protected Sub lnkUpdate_Click(sender As Object, e As System.EventArgs) Handles lnkUpdate.Click
        fp_UpdateSchedule()

    End Sub

    ''' <summary>
    ''' Client handlers are attached on every render, postbacks included. Both employee boxes share
    ''' one suggestion list (lstMatch) and the session table MemoInvoiceTableAjax, and typing text
    ''' that contains '[' clears the box before the lookup runs.
    ''' </summary>
    Protected Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender

        ' Each list button opens the full employee picker aimed at its own text box.
        lstEmp1.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=2&ReqObj=1&reqtextbxName=txtProcessedByEmp&flts=True&SkipEmployeeControl=True&ShowSupervisor=True','divFullList','txtProcessedByEmp');")
        lstEmp2.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=2&ReqObj=1&reqtextbxName=txtInformToEmp&flts=True&SkipEmployeeControl=True&ShowSupervisor=True','divFullList','txtInformToEmp');")

        ' Arrow Keys - Client Events

        txtProcessedByEmp.Attributes.Add("onclick", "javascript:selectOptionBox(1);")
        txtProcessedByEmp.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'MemoInvoiceTableAjax',true)")
        txtProcessedByEmp.Attributes.Add("autocomplete", "off")
        txtProcessedByEmp.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtProcessedByEmp')")
        txtInformToEmp.Attributes.Add("onclick", "javascript:selectOptionBox(2);")
        txtInformToEmp.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'MemoInvoiceTableAjax',true)")
        txtInformToEmp.Attributes.Add("autocomplete", "off")

        txtInformToEmp.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtInformToEmp')")

        ' txtRepeat is later read with CInt by the save and update routines. Non-digit input would
        ' make that conversion throw, and the exception would be swallowed there.
        txtRepeat.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")


        txtName.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtName.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event)")
        txtMemo.Attributes.Add("onblur", "javascript:CleanStringMemoNotes(this)")
        txtMemo.Attributes.Add("onkeypress", "javascript:return AlphaNumericMemoOnly(event)")
        txtDescription.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtDescription.Attributes.Add("onkeypress", "javascript:return AlphaNumericMemoOnly(event)")
        txtLastInvoiceNo.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtSuffix.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtSuffix.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event)")
        txtPrefix.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtPrefix.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event)")
        ' The list window receives the same CalledFrom, so it opens on the matching kind of
        ' memorized transaction.
        If Not Request.QueryString("CalledFrom") Is Nothing Then
            lnkInvoice.Attributes.Add("href", "javascript:var Nwnd= window.open('MemorizedInvoicesList.aspx?CalledFrom=" & Request.QueryString("CalledFrom") & "','MemorizedInvoices','status=0,top=200,left=50,toolbar=0,width=700,height=600,scrollbars=1,resizable=0');Nwnd.focus();")

        Else

            lnkInvoice.Attributes.Add("href", "javascript:var Nwnd= window.open('MemorizedInvoicesList.aspx','MemorizedInvoices','status=0,top=200,left=50,toolbar=0,width=700,height=600,scrollbars=1,resizable=0');Nwnd.focus();")

        End If

    End Sub

    ''' <summary>
    ''' The selection is cleared before rebinding so a leftover selected index does not highlight
    ''' whichever row now sits at that position.
    ''' </summary>
    Protected Sub lnkRefresh_Click(sender As Object, e As System.EventArgs) Handles lnkRefresh.Click

        gridMI.SelectedIndex = -1
        fp_FillGrid()

    End Sub

    ''' <summary>
    ''' Puts the cursor back in the notify employee box after its text-change postback.
    ''' </summary>
    Protected Sub txtInformToEmp_TextChanged(sender As Object, e As System.EventArgs) Handles txtInformToEmp.TextChanged
        txtInformToEmp.Focus()

    End Sub


    ''' <summary>
    ''' Puts the cursor back in the processing employee box after its text-change postback.
    ''' </summary>
    Protected Sub txtProcessedByEmp_TextChanged(sender As Object, e As System.EventArgs) Handles txtProcessedByEmp.TextChanged
        txtProcessedByEmp.Focus()

    End Sub

#Region "Local Procedures & Functions"

    ''' <summary>
    ''' Builds the grid in two stages. A base query returns the RecurringSchedules rows with four
    ''' placeholder columns: InvoiceNumber, ProjID, InvBillAmt and ClientID. A second query, chosen
    ''' by ViewState("CalledFrom") (Nothing for invoices, "Check" or "Bill"), fetches linked
    ''' transaction details that are copied into those placeholders in memory. Errors are logged and
    ''' leave the grid unbound.
    ''' </summary>
    Private Sub fp_FillGrid()
        Dim fetchSQLPart As String = ""
        Dim dt As DataTable
        Dim strSQLString As String
        Dim dRow As DataRow
        Dim drBidInfo As DataRow
        Dim dr As DataRow
        Dim dtt, dtTransactions As DataTable
        strSQLString = ""
        dt = New DataTable
        dtt = Nothing
        dtTransactions = Nothing
        Try
            ' ProjID starts as the schedule's own ProjectID, so project schedules can be matched
            ' against the Project table below.
            strSQLString = "SELECT RecurringSchedules.*, '' AS InvoiceNumber, ProjectID AS ProjID, '' AS InvBillAmt, '' AS ClientID FROM RecurringSchedules"
            If ViewState("CalledFrom") Is Nothing Then
                ' The invoice list leaves out checks and vendor bills, which are listed only in
                ' their own modes.
                strSQLString &= " WHERE BQTableID <> " & CInt(BQTableID.Check) & " AND BQTableID <> " & CInt(BQTableID.VendorBill) & " "
                If (Session("gs_DataProvider").ToString.ToUpper = "SQL") Then
                    ' Each column prefers the TransactionTable value and falls back to
                    ' RetainerHistory. A schedule linked to either kind of transaction thus gets
                    ' its invoice number, project, amount and client; SQL Server uses CASE and the
                    ' other provider IIF for the same choice.
                    fetchSQLPart = "(SELECT CASE WHEN(TransactionTable.ClientID IS NULL) THEN RetainerHistory.ClientID ELSE TransactionTable.ClientID END) AS ClientID, "
                    fetchSQLPart &= "(SELECT CASE WHEN(TransactionTable.TransactionInvNum IS NULL) THEN RetainerHistory.TransactionInvNum ELSE TransactionTable.TransactionInvNum END) AS InvoiceNumber, "
                    fetchSQLPart &= "(SELECT CASE WHEN(TransactionTable.ProjectID IS NULL) THEN RetainerHistory.ProjectID ELSE TransactionTable.ProjectID END) AS ProjID, "
                    fetchSQLPart &= "(SELECT CASE WHEN(TransactionTable.TransactionInvBillAmt IS NULL) THEN RetainerHistory.TransactionInvBillAmt ELSE TransactionTable.TransactionInvBillAmt END) AS InvBillAmt, "
                    fetchSQLPart &= "(SELECT CASE WHEN(TransactionTable.TransactionID IS NULL) THEN RetainerHistory.TransactionID ELSE TransactionTable.TransactionID END) AS TID "
                Else
                    fetchSQLPart = "IIF(TransactionTable.ClientID IS NULL, RetainerHistory.ClientID, TransactionTable.ClientID) AS ClientID, "
                    fetchSQLPart &= "IIF(TransactionTable.TransactionInvNum IS NULL, RetainerHistory.TransactionInvNum, TransactionTable.TransactionInvNum) AS InvoiceNumber, "
                    fetchSQLPart &= "IIF(TransactionTable.ProjectID IS NULL, RetainerHistory.ProjectID, TransactionTable.ProjectID) AS ProjID, "
                    fetchSQLPart &= "IIF(TransactionTable.TransactionInvBillAmt IS NULL, RetainerHistory.TransactionInvBillAmt, TransactionTable.TransactionInvBillAmt) AS InvBillAmt, "
                    fetchSQLPart &= "IIF(TransactionTable.TransactionID IS NULL, RetainerHistory.TransactionID, TransactionTable.TransactionID) AS TID "
                End If
                ' Both joins are LEFT joins on the schedule's TransactionID, so every schedule
                ' yields a row even when neither table matches.
                fetchSQLPart &= "FROM (RecurringSchedules LEFT JOIN TransactionTable ON RecurringSchedules.TransactionID = TransactionTable.TransactionID) "
                fetchSQLPart &= "LEFT JOIN RetainerHistory ON RecurringSchedules.TransactionID = RetainerHistory.TransactionID;"
            ElseIf ViewState("CalledFrom") = "Check" Then
                strSQLString &= " WHERE BQTableID = " & CInt(BQTableID.Check) & " "
                ' Check mode returns the check number, payee, amount and account text
                ' AccountId.AccountName. The CheckID is returned as TID so it can be matched to
                ' each schedule's TransactionID.
                fetchSQLPart = "CheckDetails.CheckNumber AS [Check Number],CheckDetails.PayeeFullName AS [Payee],CheckDetails.Amount AS [Check Amount],CheckDetails.CheckID AS TID,AccountList.AccountId + '.' + AccountList.AccountName AS [Account] "
                fetchSQLPart &= "FROM (((RecurringSchedules LEFT JOIN CheckDetails ON CheckDetails.CheckId=RecurringSchedules.TransactionID) "
                fetchSQLPart &= "LEFT JOIN APTransactionTable ON APTransactionTable.CheckId=CheckDetails.CheckId) LEFT JOIN AccountList ON AccountList.AccountId=APTransactionTable.ParentAccountId )"


            ElseIf ViewState("CalledFrom") = "Bill" Then
                strSQLString &= " WHERE BQTableID = " & CInt(BQTableID.VendorBill) & " "
                ' Bill mode groups by bill so each bill gets one row with a summed cost. The cost
                ' is TECostRate times aHours where Datatbl is 'TE', otherwise times TEHours. On
                ' SQL Server the bill ID is converted to text before MAX.
                fetchSQLPart = "MAX(VendorBill.BillNumber) AS [Bill Number],MAX(VendorBill.BillRef) AS [BillRef]," & IIf(Session("gs_DataProvider").ToUpper <> "SQL" _
                                                                                      , "MAX(VendorBill.VendorBillId)", "MAX(CONVERT(VARCHAR(40),VendorBill.VendorBillId))") & " AS TID,SUM( " & _
                                                                                        IIf(Session("gs_DataProvider").ToUpper = "SQL", "CASE WHEN Datatbl='TE' THEN  TECostRate*aHours ELSE  TECostRate*TEHours END", "IIF(Datatbl='TE',TECostRate*aHours,TECostRate*TEHours)") & _
                " )AS VBAmount "
                fetchSQLPart &= "FROM ((RecurringSchedules LEFT JOIN VendorBill ON VendorBill.VendorBillId=RecurringSchedules.TransactionID) LEFT JOIN TimeExpense ON TimeExpense.VendorBillId=VendorBill.VendorBillId) GROUP BY VendorBill.VendorBillId "
            End If

            dt = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strSQLString, True) 'execute the query

            If fetchSQLPart.Trim <> "" Then
                ' First pass: every row whose ProjID matches a project gets that project's
                ' contract amount and client. It runs before the transaction pass, so rows linked
                ' to a transaction are then overwritten with that transaction's values. For
                ' example, a schedule for project P keeps P's ProjectConAmt as its amount unless a
                ' linked transaction replaces it.
                dtt = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), "SELECT ProjectID, ProjectConAmt, ClientID FROM Project;", True)
                For Each drBidInfo In dtt.Rows
                    For Each dRow In dt.Select("ProjID='" & drBidInfo("ProjectID").ToString & "'")
                        dRow("InvBillAmt") = drBidInfo("ProjectConAmt")
                        dRow("ClientID") = drBidInfo("ClientID")
                    Next
                Next

                ' fetchSQLPart already carries its own FROM clause, so only SELECT is prefixed
                ' here.
                dtTransactions = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), "SELECT " & fetchSQLPart, True)

                For Each dr In dtTransactions.Rows
                    ' Each fetched transaction row is copied into every schedule row whose
                    ' TransactionID matches its TID.
                    For Each drtransInfo As DataRow In dt.Select("TransactionID='" & dr("TID").ToString & "'")
                        If ViewState("CalledFrom") Is Nothing Then
                            drtransInfo("InvoiceNumber") = dr("InvoiceNumber")
                            drtransInfo("ProjID") = dr("ProjID")
                            drtransInfo("InvBillAmt") = dr("InvBillAmt")
                            drtransInfo("ClientID") = dr("ClientID")
                        ElseIf ViewState("CalledFrom") = "Check" Then
                            drtransInfo("InvoiceNumber") = dr("Check Number")
                            drtransInfo("ProjID") = dr("Payee")
                            drtransInfo("InvBillAmt") = dr("Check Amount")
                            drtransInfo("ClientID") = dr("Account")
                        ElseIf ViewState("CalledFrom") = "Bill" Then
                            drtransInfo("InvoiceNumber") = dr("Bill Number")
                            drtransInfo("ProjID") = dr("BillRef")
                            drtransInfo("InvBillAmt") = dr("VBAmount")
                        End If
                    Next
                Next
            End If
            ' Headers are renamed before DataBind so the first render already shows the check or
            ' bill captions.
            If Not ViewState("CalledFrom") Is Nothing Then
                ChangeGridColumns(CStr(ViewState("CalledFrom")))
            End If

            gridMI.DataSource = dt
            gridMI.DataBind()
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally

            dt = Nothing
            dtt = Nothing
            dtTransactions = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Switches between the list view and the edit view with CSS display. Both panels stay in the
    ''' page and keep their view state. Each mode also sets its own buttons and points the help link
    ''' at a topic chosen by CalledFrom. A mode other than the two known ones changes nothing.
    ''' </summary>
    Private Sub fp_HideShowControls(pMode As String)

        If pMode = "HIDE_EDIT_PANEL" Then 'HIDE_EDIT_PANEL Or LOAD invoice from Invoice selector dialog
            pnlEditPanel.Style.Add("display", "none")
            pnlMain.Style.Add("display", "block")
            lnkSave.Visible = False
            lnkUpdate.Visible = False
            lnkEditClose.Visible = False
            lnkInvoice.Visible = True
            lnkRefresh.Visible = True
            lnkClose.Visible = True
            ' A CalledFrom other than WriteChecks or Bills leaves the help link as it was.
            If Not Request.QueryString("CalledFrom") Is Nothing Then
                If Request.QueryString("CalledFrom") = "WriteChecks" Then
                    lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Memorized_Checks.htm',false)")
                ElseIf Request.QueryString("CalledFrom") = "Bills" Then
                    lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Memorized_Bills.htm',false)")
                End If
            Else
                lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Memorized_Invoices_List.htm',false)")
            End If
        ElseIf pMode = "HIDE_GRID" Then  'display of the edit panel

            pnlEditPanel.Style.Add("display", "block")
            pnlEditPanel.Style.Add("top", "46px")
            pnlMain.Style.Add("display", "none")

            lnkSave.Visible = True
            lnkUpdate.Visible = True
            lnkEditClose.Visible = True
            lnkInvoice.Visible = False
            lnkRefresh.Visible = False
            lnkClose.Visible = False
            If Not Request.QueryString("CalledFrom") Is Nothing Then
                If Request.QueryString("CalledFrom") = "WriteChecks" Then
                    lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Memorized_Checks.htm',false)")
                ElseIf Request.QueryString("CalledFrom") = "Bills" Then
                    lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Memorize_Bill.htm',false)")
                End If
            Else
                lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Automatic_Billing.htm',false)")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the edit panel back to the selected row's schedule through an UPDATE built clause by
    ''' clause. Each failed check shows an alert, focuses its box and exits before anything runs, so
    ''' the partly built statement is discarded. It needs gridMI.SelectedItem set by
    ''' gridMI_SelectedIndexChanged, and exceptions are swallowed without a message.
    ''' </summary>
    Private Sub fp_UpdateSchedule()
        Dim strSQLString As String = ""  'sql query variable 
        Dim NewStartDate As String
        Dim recurvalue As String
        strSQLString = "UPDATE RecurringSchedules SET "

        Try
            If txtName.Text.Trim = "" Then
                Alert.Show("Please enter memorized record name.")
                txtName.Focus()
                Exit Sub
            ElseIf txtName.Text.Trim.ToUpper() <> gridMI.SelectedItem.Cells(4).Text.ToUpper AndAlso gf_ExecuteQueryScalar("SELECT Count(RecurringName) FROM RecurringSchedules WHERE RecurringName='" & txtName.Text.Trim.Replace("'", "''") & "'", CType(Session("CnGlobal"), OleDbConnection)) <> "0" Then
                Alert.Show("The Record name you entered already exists, please chose different one.")
                txtName.Focus()
                Exit Sub
            Else
                ' Never expires writes only RecurOption 1 and leaves RecurValue as stored. An end
                ' date is written as its OLE Automation date number.
                If optNeverExpires.Checked = True Then
                    strSQLString &= "RecurOption = 1, "
                ElseIf optEndDate.Checked = True Then

                    strSQLString &= "RecurOption = 2, "
                    Dim strDate As String = gf_ConvertDateToString(CType(txtEndDate.Text, Date).Day, CType(txtEndDate.Text, Date).Month, CType(txtEndDate.Text, Date).Year)
                    strSQLString &= "RecurValue = " & CDate(strDate).ToOADate() & ", "
                Else
                    If txtRepeat.Text = "" Then
                        If Not ViewState("CalledFrom") Is Nothing Then
                            Alert.Show("Please enter the number of times to generate the " & ViewState("CalledFrom").ToString & ".")
                        Else
                            Alert.Show("Please enter the number of times to generate the invoice.")
                        End If
                        txtRepeat.Focus()
                        Exit Sub
                    Else
                        ' A repeat count is stored as the days from the start date to the end of
                        ' that many periods. Weekly 3 gives 21; semimonthly steps are 15 days.
                        ' Month frequencies use AddMonths, so monthly 2 gives the real calendar
                        ' span of 59 to 62 days. gridMI_SelectedIndexChanged reverses this
                        ' conversion.
                        strSQLString &= "RecurOption = 3, "
                        recurvalue = txtRepeat.Text
                        Dim strStartOrigDate As String = CType(txtStartDate.Text, Date).Day
                        ' A non-numeric repeat count makes CInt throw in the Select below. The
                        ' outer Catch swallows it, so nothing is updated and no message appears.
                        Dim StartDate As Date = gf_ConvertDateToString(strStartOrigDate, CType(txtStartDate.Text, Date).Month, CType(txtStartDate.Text, Date).Year)
                        Select Case ddFrequency.SelectedValue.ToUpper
                            Case "WEEKLY"
                                recurvalue = DateDiff(DateInterval.Day, StartDate, StartDate.AddDays(7 * CInt(recurvalue)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                            Case "BIWEEKLY"
                                recurvalue = DateDiff(DateInterval.Day, StartDate, StartDate.AddDays(14 * CInt(recurvalue)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                            Case "SEMIMONTHLY"
                                recurvalue = DateDiff(DateInterval.Day, StartDate, StartDate.AddDays(15 * CInt(recurvalue)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                            Case "MONTHLY"
                                recurvalue = DateDiff(DateInterval.Day, StartDate, StartDate.AddMonths(CInt(recurvalue)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                            Case "BIMONTHLY"
                                recurvalue = DateDiff(DateInterval.Day, StartDate, StartDate.AddMonths(2 * CInt(recurvalue)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                            Case "QUARTERLY"
                                recurvalue = DateDiff(DateInterval.Day, StartDate, StartDate.AddMonths(3 * CInt(recurvalue)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                            Case "SEMI-ANNUALLY"
                                recurvalue = DateDiff(DateInterval.Day, StartDate, StartDate.AddMonths(6 * CInt(recurvalue)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                            Case "ANNUALLY"
                                recurvalue = DateDiff(DateInterval.Day, StartDate, StartDate.AddYears(1 * CInt(recurvalue)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                        End Select
                        strSQLString &= "RecurValue = " & recurvalue & ", "
                    End If
                End If
                ' AlertType 1 stores the employee who processes the transaction and AlertType 2
                ' the employee who is notified. Both go into the same EmployeeID column.
                If optProcessedBy.Checked Then
                    strSQLString &= "AlertType = 1, "
                    If txtProcessedByEmp.Text.Trim = "" Then
                        If Not ViewState("CalledFrom") Is Nothing Then
                            Alert.Show("Please specify to whom the " & ViewState("CalledFrom").ToString & " will be shown for processing.")
                        Else
                            Alert.Show("Please specify to whom the invoice will be shown for processing.")
                        End If
                        txtProcessedByEmp.Focus()
                        Exit Sub
                    Else
                        strSQLString &= "EmployeeID = '" & txtProcessedByEmp.Text.Trim.Replace("'", "''") & "', "
                    End If
                Else
                    strSQLString &= "AlertType = 2, "
                    If txtInformToEmp.Text.Trim = "" Then
                        If Not ViewState("CalledFrom") Is Nothing Then
                            Alert.Show("Please specify to who will be notified about the processing of " & ViewState("CalledFrom").ToString & ".")
                        Else
                            Alert.Show("Please specify to who will be notified about the processing of invoice.")
                        End If
                        txtInformToEmp.Focus()
                        Exit Sub
                    Else
                        strSQLString &= "EmployeeID = '" & txtInformToEmp.Text.Trim.Replace("'", "''") & "', "
                    End If
                End If
                ' The base is 1 for the next invoice number or 2 for a custom one, then +3 for
                ' released time and +6 for released expenses. A custom number with both releases
                ' gives 2 + 3 + 6 = 11. gridMI_SelectedIndexChanged decodes the same sums.
                Dim TransactionOption As Integer
                If optNextInvoiceNo.Checked = True Then
                    TransactionOption = 1 'next invoice option
                Else
                    TransactionOption = 2 ' custom invoice option
                End If
                If optCustomInvoiceNo.Checked Then
                    If txtLastInvoiceNo.Text = "" Then
                        Alert.Show("You have selected to use custom invoice number, Please specify the one.")
                        txtLastInvoiceNo.Focus()
                        Exit Sub
                    ElseIf txtLastInvoiceNo.Text.Length + txtPrefix.Text.Length + txtSuffix.Text.Length > 93 Then
                        Alert.Show("The Custom Invoice Number length exceeds the maximum limit of 93 characters.")
                        If txtSuffix.Text <> "" Then
                            txtSuffix.Focus()
                        ElseIf txtPrefix.Text <> "" Then
                            txtPrefix.Focus()
                        Else
                            txtLastInvoiceNo.Focus()
                        End If
                        Exit Sub
                    End If
                End If

                If chkReleaseTime.Checked = True Then TransactionOption += 3
                If chkReleaseExpenses.Checked = True Then TransactionOption += 6
                strSQLString &= "TransactionOption = " & TransactionOption & ", "
                ' Single quotes in the name, description and invoice-number parts are doubled
                ' before being placed in the SQL text.
                strSQLString &= "RecurringName = '" & txtName.Text.Trim.Replace("'", "''") & "', "
                ' An empty description is not written, so clearing the box keeps the stored
                ' description.
                If txtDescription.Text <> "" Then
                    strSQLString &= "Description = '" & txtDescription.Text.Trim.Replace("'", "''") & "', "
                End If
                strSQLString &= "Frequency = '" & ddFrequency.SelectedValue & "', "
                Dim strOrigDate As String = CType(txtStartDate.Text, Date).Day
                NewStartDate = gf_ConvertDateToString(strOrigDate, CType(txtStartDate.Text, Date).Month, CType(txtStartDate.Text, Date).Year)
                ' The non-SQL provider takes date literals between # signs and SQL Server a quoted
                ' string. MakeUSDATE supplies the date text for both.
                If UCase(Session("gs_DataProvider")) = "JET" Then                      ' this is located at mdlGProc 
                    strSQLString &= "StartDate = #" & MakeUSDATE(CType(NewStartDate, Date)) & "#, "
                Else
                    strSQLString &= "StartDate = '" & MakeUSDATE(CType(NewStartDate, Date)) & "', "
                End If
                ' The three parts are joined with Chr(254) so gridMI_SelectedIndexChanged can
                ' split them back apart.
                strSQLString &= "NextInvNo = '" & txtPrefix.Text.Replace("'", "''") & Chr(254) & txtLastInvoiceNo.Text.Replace("'", "''") & Chr(254) & txtSuffix.Text.Replace("'", "''") & "', "
                strSQLString &= "RecMemo = '" & gf_CleanString(txtMemo.Text.Trim) & "', "
                ' When a schedule goes from inactive back to active, ProcessCounter is raised to
                ' the day count from the start date to today if it is lower. A start 40 days ago
                ' with a stored counter of 10 sets it to 40, while a counter of 45 is left alone.
                If DirectCast(gridMI.SelectedItem.FindControl("chkGridInactive"), CheckBox).Checked = True AndAlso chkInactive.Checked = False Then
                    If CInt(gridMI.SelectedItem.Cells(18).Text) < DateDiff(DateInterval.Day, CType(NewStartDate, Date), System.DateTime.Now.Date) Then
                        strSQLString &= "ProcessCounter = " & DateDiff(DateInterval.Day, CType(NewStartDate, Date), System.DateTime.Now.Date) & ", "
                    End If

                End If
                ' A checked box is True, which Visual Basic holds as -1. Multiplying by -1 writes
                ' 1 for checked and 0 for unchecked.
                strSQLString &= "isInActive = " & chkInactive.Checked * -1 & ", "
                ' CreatedBy is overwritten with the current user on every update.
                strSQLString &= "CreatedBy = '" & Session("gs_UserID") & "', "

                strSQLString &= "UseMemoOnInvoice = " & chkUseMemo.Checked * -1 & ", "
                strSQLString &= "ProcessAsDraft = " & chkProcessAsDraft.Checked * -1 & ", "
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    strSQLString &= "LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#"       'Always in Universal Time

                    ' The row is found by the GUID from grid cell 0, written in each provider's
                    ' GUID literal form.
                    strSQLString &= " WHERE RecurringID= {guid {" & gridMI.SelectedItem.Cells(0).Text & "}} "
                Else
                    strSQLString &= "LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"        'Always in Universal Time

                    strSQLString &= " WHERE RecurringID= '{" & gridMI.SelectedItem.Cells(0).Text & "}'"
                End If
                ' The success message uses the CalledFrom label ("Check" or "Bill") when set,
                ' otherwise the word Invoice.
                gf_ExecuteQuery(Session("CnGlobal"), strSQLString)
                If Not ViewState("CalledFrom") Is Nothing Then
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Billing_MemorizedInvoicesMain), "Conformation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('" & ViewState("CalledFrom").ToString & " updated successfully!'); </script>")
                Else
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Billing_MemorizedInvoicesMain), "Conformation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Invoice updated successfully!'); </script>")
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a new schedule from the edit panel. Column names and values are built as two
    ''' parallel lists that must stay in the same order. Every piece ends with ", " except
    ''' LastUpdated, which comes last so the closing parenthesis follows directly. Validation
    ''' mirrors fp_UpdateSchedule, except the name must be unused by any schedule; exceptions are
    ''' swallowed.
    ''' </summary>
    Private Sub fp_SaveSchedule()

        Dim strSQLString, strSQLValues As String
        strSQLString = ""
        strSQLValues = ""
        Dim recurvalue As String
        Dim NewStartDate As String

        Try
            If txtName.Text.Trim = "" Then
                Alert.Show("Please enter memorized record name.")
                txtName.Focus()
                Exit Sub
            ElseIf gf_ExecuteQueryScalar("SELECT Count(RecurringName) FROM RecurringSchedules WHERE RecurringName='" & txtName.Text.Trim.Replace("'", "''") & "'", CType(Session("CnGlobal"), OleDbConnection)) <> "0" Then
                Alert.Show("The Record name you entered already exists, please chose different one.")
                txtName.Focus()
                Exit Sub
            Else
                ' Never expires stores RecurValue 0. The other options store the end-date number
                ' or the repeat span in days, exactly as in fp_UpdateSchedule.
                If optNeverExpires.Checked = True Then
                    strSQLString = "RecurOption, "
                    strSQLValues = "1, "
                    strSQLString &= "RecurValue, "
                    strSQLValues &= "0, "
                ElseIf optEndDate.Checked = True Then
                    strSQLString = "RecurOption, "
                    strSQLValues = "2, "
                    Dim strDate As String = gf_ConvertDateToString(CType(txtEndDate.Text, Date).Day, CType(txtEndDate.Text, Date).Month, CType(txtEndDate.Text, Date).Year)
                    strSQLString &= "RecurValue, "
                    strSQLValues &= "" & CDate(strDate).ToOADate() & ", "
                Else
                    If txtRepeat.Text = "" Then
                        If Not ViewState("CalledFrom") Is Nothing Then
                            Alert.Show("Please enter the number of times to generate the " & ViewState("CalledFrom").ToString & ".")
                        Else
                            Alert.Show("Please enter the number of times to generate the invoice.")
                        End If
                        txtRepeat.Focus()
                        Exit Sub
                    Else
                        strSQLString = "RecurOption, "
                        strSQLValues = "3, "
                        strSQLString &= "RecurValue, "
                        recurvalue = txtRepeat.Text
                        Dim strStartOrigDate As String = CType(txtStartDate.Text, Date).Day
                        Dim StartDate As Date = gf_ConvertDateToString(strStartOrigDate, CType(txtStartDate.Text, Date).Month, CType(txtStartDate.Text, Date).Year)
                        Select Case ddFrequency.SelectedValue.ToUpper
                            Case "WEEKLY"
                                recurvalue = DateDiff(DateInterval.Day, StartDate, StartDate.AddDays(7 * CInt(recurvalue)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                            Case "BIWEEKLY"
                                recurvalue = DateDiff(DateInterval.Day, StartDate, StartDate.AddDays(14 * CInt(recurvalue)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                            Case "SEMIMONTHLY"
                                recurvalue = DateDiff(DateInterval.Day, StartDate, StartDate.AddDays(15 * CInt(recurvalue)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                            Case "MONTHLY"
                                recurvalue = DateDiff(DateInterval.Day, StartDate, StartDate.AddMonths(CInt(recurvalue)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                            Case "BIMONTHLY"
                                recurvalue = DateDiff(DateInterval.Day, StartDate, StartDate.AddMonths(2 * CInt(recurvalue)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                            Case "QUARTERLY"
                                recurvalue = DateDiff(DateInterval.Day, StartDate, StartDate.AddMonths(3 * CInt(recurvalue)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                            Case "SEMI-ANNUALLY"
                                recurvalue = DateDiff(DateInterval.Day, StartDate, StartDate.AddMonths(6 * CInt(recurvalue)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                            Case "ANNUALLY"
                                recurvalue = DateDiff(DateInterval.Day, StartDate, StartDate.AddYears(1 * CInt(recurvalue)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                        End Select
                        strSQLValues &= recurvalue & ", "
                    End If
                End If
                If optProcessedBy.Checked Then
                    strSQLString &= "AlertType,"
                    strSQLValues &= "1, "
                    If txtProcessedByEmp.Text.Trim = "" Then
                        If Not ViewState("CalledFrom") Is Nothing Then
                            Alert.Show("Please specify to whom the " & ViewState("CalledFrom").ToString & " will be shown for processing.")
                        Else
                            Alert.Show("Please specify to whom the invoice will be shown for processing.")
                        End If
                        txtProcessedByEmp.Focus()
                        Exit Sub
                    Else
                        strSQLString &= "EmployeeID, "
                        strSQLValues &= "'" & txtProcessedByEmp.Text.Trim.Replace("'", "''") & "', "
                    End If
                Else
                    strSQLString &= "AlertType, "
                    strSQLValues &= "2, "
                    If txtInformToEmp.Text.Trim = "" Then
                        If Not ViewState("CalledFrom") Is Nothing Then
                            Alert.Show("Please specify to who will be notified about the processing of " & ViewState("CalledFrom").ToString & ".")
                        Else
                            Alert.Show("Please specify to who will be notified about the processing of invoice.")
                        End If
                        txtInformToEmp.Focus()
                        Exit Sub
                    Else
                        strSQLString &= "EmployeeID, "
                        strSQLValues &= "'" & txtInformToEmp.Text.Trim.Replace("'", "''") & "', "
                    End If
                End If
                Dim TransactionOption As Integer
                If optNextInvoiceNo.Checked = True Then
                    TransactionOption = 1 'next invoice option
                Else
                    TransactionOption = 2 ' custom invoice option 
                End If
                If optCustomInvoiceNo.Checked Then
                    If txtLastInvoiceNo.Text = "" Then
                        Alert.Show("You have selected to use custom invoice number, Please specify the one.")
                        txtLastInvoiceNo.Focus()
                        Exit Sub
                    ElseIf txtLastInvoiceNo.Text.Length + txtPrefix.Text.Length + txtSuffix.Text.Length > 93 Then
                        Alert.Show("The Custom Invoice Number length exceeds the maximum limit of 93 characters.")
                        If txtSuffix.Text <> "" Then
                            txtSuffix.Focus()
                        ElseIf txtPrefix.Text <> "" Then
                            txtPrefix.Focus()
                        Else
                            txtLastInvoiceNo.Focus()
                        End If
                        Exit Sub
                    End If
                End If
                If chkReleaseTime.Checked = True Then TransactionOption += 3
                If chkReleaseExpenses.Checked = True Then TransactionOption += 6
                strSQLString &= "TransactionOption, "
                strSQLValues &= "" & TransactionOption & ", "
                strSQLString &= "RecurringName, "
                strSQLValues &= "'" & txtName.Text.Trim.Replace("'", "''") & "', "
                strSQLString &= "Description, "
                ' Unlike the update, the description is always written, even when empty.
                strSQLValues &= "'" & txtDescription.Text.Trim.Replace("'", "''") & "', "
                strSQLString &= "Frequency, "
                strSQLValues &= "'" & ddFrequency.SelectedValue & "', "
                Dim strOrigDate As String = CType(txtStartDate.Text, Date).Day
                NewStartDate = gf_ConvertDateToString(strOrigDate, CType(txtStartDate.Text, Date).Month, CType(txtStartDate.Text, Date).Year)

                If UCase(Session("gs_DataProvider")) = "JET" Then                      ' this is located at mdlGProc 
                    strSQLString &= "StartDate, "
                    strSQLValues &= "#" & MakeUSDATE(CType(NewStartDate, Date)) & "#, "
                Else
                    strSQLString &= "StartDate, "
                    strSQLValues &= "'" & MakeUSDATE(CType(NewStartDate, Date)) & "', "
                End If

                strSQLString &= "NextInvNo, "
                strSQLValues &= "'" & txtPrefix.Text.Replace("'", "''") & Chr(254) & txtLastInvoiceNo.Text.Replace("'", "''") & Chr(254) & txtSuffix.Text.Replace("'", "''") & "', "
                strSQLString &= "RecMemo, "
                strSQLValues &= "'" & gf_CleanString(txtMemo.Text.Trim) & "', "
                strSQLString &= "isInActive, "
                ' Negating a Boolean turns True (-1) into 1 and False into 0.
                strSQLValues &= "" & -chkInactive.Checked & ", "
                strSQLString &= "CreatedBy, "
                strSQLValues += "'" & Session("gs_UserID") & "', "
                strSQLString &= "UseMemoOnInvoice, "
                strSQLValues &= "" & -chkUseMemo.Checked & ", "
                ' BQTableID records the source from CalledFrom: 0 for MI or IR, 2 for Project, 4
                ' for WriteChecks, 3 for Bills and 1 for anything else. These are the values
                ' gridMI_ItemDataBound turns into icons.
                strSQLString &= "BQTableID, "
                If Request.QueryString("CalledFrom") = "MI" Or Request.QueryString("CalledFrom") = "IR" Then
                    strSQLValues &= "0, "
                ElseIf Request.QueryString("CalledFrom") = "Project" Then
                    strSQLValues &= "2, "
                    ' Only project schedules store the project ID and the draft flag.
                    strSQLString &= "ProjectID, "
                    strSQLValues &= "'" & txtInvoice.Text.Trim.Replace("'", "''") & "', "
                    strSQLString &= "ProcessAsDraft, "
                    strSQLValues &= "" & -chkProcessAsDraft.Checked & ", "
                ElseIf Request.QueryString("CalledFrom") = "WriteChecks" Then
                    strSQLValues &= "4, "
                ElseIf Request.QueryString("CalledFrom") = "Bills" Then
                    strSQLValues &= "3, "
                Else
                    strSQLValues &= "1, "
                End If

                ' New schedules start with ProcessCounter 0.
                strSQLString &= "ProcessCounter, "
                strSQLValues &= "0, "

                ' Every insert gets a fresh GUID as RecurringID. TransactionID comes from the
                ' CheckId found by fp_fillEditPanel, the VBID kept in ViewState, or the
                ' TransactionID query value. On the non-SQL provider the bill and transaction IDs
                ' pass through Guid.Parse, so a non-GUID value throws and nothing is inserted.
                If Request.QueryString("CalledFrom") = "WriteChecks" Then
                    Dim CheckNewGUID As String = System.Guid.NewGuid.ToString()
                    If UCase(Session("gs_DataProvider")) = "JET" Then                      ' check data provider type
                        strSQLString &= "RecurringID, "
                        strSQLValues &= "{guid {" & CheckNewGUID & "}} , "
                        strSQLString &= "TransactionID, "
                        strSQLValues = strSQLValues + "{guid {" & ViewState("CheckId") & "}} , "
                        strSQLString &= "LastUpdated "
                        strSQLValues &= "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#"       'Always in Universal Time

                    Else
                        strSQLString &= "RecurringID, "
                        strSQLValues &= "'{" & CheckNewGUID & "}' , "
                        strSQLString &= "TransactionID, "
                        strSQLValues = strSQLValues + "'{" & ViewState("CheckId") & "}' , "
                        strSQLString &= "LastUpdated "
                        strSQLValues &= "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"        'Always in Universal Time

                    End If
                ElseIf Request.QueryString("CalledFrom") = "Bills" Then
                    Dim BillNewGUID As String = System.Guid.NewGuid.ToString()
                    If UCase(Session("gs_DataProvider")) = "JET" Then                      ' check data provider type
                        strSQLString &= "RecurringID, "
                        strSQLValues &= "{guid {" & BillNewGUID & "}} , "
                        strSQLString &= "TransactionID, "
                        strSQLValues = strSQLValues + "{guid {" & System.Guid.Parse(CStr(ViewState("VBID"))).ToString("D") & "}} , "
                        strSQLString &= "LastUpdated "
                        strSQLValues &= "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#"       'Always in Universal Time

                    Else
                        strSQLString &= "RecurringID, "
                        strSQLValues &= "'{" & BillNewGUID & "}' , "
                        strSQLString &= "TransactionID, "
                        strSQLValues = strSQLValues + "'{" & Replace(CStr(ViewState("VBID")), "'", "''") & "}' , "
                        strSQLString &= "LastUpdated "
                        strSQLValues &= "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"        'Always in Universal Time

                    End If
                Else
                    Dim TransactionGUID = System.Guid.NewGuid.ToString()
                    If UCase(Session("gs_DataProvider")) = "JET" Then

                        strSQLString &= "RecurringID, "
                        strSQLValues &= "{guid {" & TransactionGUID & "}} , "
                        strSQLString &= "TransactionID, "
                        strSQLValues = strSQLValues + "{guid {" & System.Guid.Parse(Request.QueryString("TransactionID")).ToString("D") & "}} , "
                        strSQLString &= "LastUpdated "
                        strSQLValues &= "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#"       'Always in Universal Time
                    Else
                        strSQLString &= "RecurringID, "
                        strSQLValues &= "'{" & TransactionGUID & "}' , "
                        strSQLString &= "TransactionID, "
                        strSQLValues = strSQLValues + "'{" & Replace(Request.QueryString("TransactionID"), "'", "''") & "}' , "
                        strSQLString &= "LastUpdated "
                        strSQLValues &= "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"        'Always in Universal Time

                    End If
                End If

                ' Neither list ends with a trailing comma, so both can be wrapped directly.
                strSQLString = "INSERT INTO RecurringSchedules(" & strSQLString & ") VALUES(" & strSQLValues & ");"
                gf_ExecuteQuery(Session("CnGlobal"), strSQLString)
                If Not ViewState("CalledFrom") Is Nothing Then
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Billing_MemorizedInvoicesMain), "Conformation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('" & ViewState("CalledFrom").ToString & " memorized successfully!'); </script>")
                Else
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Billing_MemorizedInvoicesMain), "Conformation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Invoice memorized successfully!'); </script>")

                End If
                ' Save is disabled after a successful insert, so a second click cannot insert the
                ' same schedule again.
                lnkSave.Enabled = False


            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Loads active employees as an ID plus a display text of the ID, " |. " and the first name.
    ''' SQL Server uses COALESCE so a missing first name still gives the ID, while the other
    ''' provider joins with &amp;. A SUPERVISOR entry is inserted first, and the table is kept in
    ''' the session for the employee suggestion boxes. Failures are swallowed.
    ''' </summary>
    Private Sub fp_FillEmployeeID()
        Dim nRow As DataRow = Nothing
        Dim dtEMP As DataTable
        Dim strSQLString As String
        Try
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                strSQLString = "SELECT  EmployeeID, EmployeeID + ' |. ' + coalesce(EmpFName,'')  as ID "
            Else
                strSQLString = "SELECT EmployeeID, EmployeeID & "" |. "" & EmpFName  as ID "
            End If
            strSQLString &= " FROM Employee WHERE Status = 'Active';"
            'Create a disconnected Datatable and Load the Employees Data that required
            dtEMP = gf_GetDataTable(CType(Session("CnGlobal"), OleDbConnection), strSQLString, 1, 10, CInt(Session("MaximumRecords")), True)
            nRow = dtEMP.NewRow
            nRow(0) = "SUPERVISOR"
            nRow(1) = "SUPERVISOR"
            dtEMP.Rows.InsertAt(nRow, 0)
            Session("MemoInvoiceTableAjax") = dtEMP

            'NOTE: nRow is dataRow and is not disposable
        Catch ex As Exception
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Prepares the edit panel when the page is opened from another screen. It is called on the
    ''' first load and again by lnkEditClose_Click for checks and bills. It fills the invoice number
    ''' and amount from the query string and hides Update as for a new record, then branches on
    ''' CalledFrom.
    ''' </summary>
    Protected Sub fp_fillEditPanel()
        ' Template used from Project edit
        fp_HideShowControls("HIDE_GRID")

        txtInvoice.Text = Request.QueryString("TransactionInvNum")
        txtAmount.Text = Request.QueryString("TransactionInvBillAmt")
        lnkUpdate.Visible = False
        ddFrequency.SelectedIndex = 4

        If Request.QueryString("CalledFrom") = "Project" Then

            Try
                ' If this project already has a schedule, the grid is bound and that row is loaded
                ' as an existing record with Update shown. gridMI_ItemDataBound supplies the
                ' selection. Otherwise the panel starts as a new schedule named after the project,
                ' and an empty count result is treated as zero.
                Dim validateProjectID As String = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM RecurringSchedules WHERE ProjectId='" & Replace(Request.QueryString("TransactionInvNum"), "'", "''") & "';", CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                If validateProjectID.Trim = "" Then
                    validateProjectID = "0"
                End If
                If CDbl(validateProjectID) > 0 Then
                    fp_FillGrid()
                    gridMI_SelectedIndexChanged(Nothing, Nothing)
                    lnkUpdate.Visible = True
                Else
                    lblInvoice.Text = Session("gs_Project_CusLabels_0") & " ID:"
                    txtDescription.Text = Request.QueryString("pName")
                    txtName.Text = Request.QueryString("TransactionInvNum")
                    ddFrequency.SelectedIndex = 4
                End If
                ' Project schedules use neither the notify settings nor the amount box.
                pnlNotifySettings.Enabled = False
                chkProcessAsDraft.Enabled = True
                txtAmount.Visible = False
                lblchgAmt.Visible = False
            Catch ex As Exception
            End Try
        ElseIf Request.QueryString("CalledFrom") = "RH" Then
            ' Release options are locked for retainer history, which fp_SaveSchedule stores as
            ' type 1, the same type gridMI_SelectedIndexChanged locks.
            chkReleaseTime.Enabled = False
            chkReleaseExpenses.Enabled = False
        ElseIf Request.QueryString("CalledFrom") = "WriteChecks" Then
            ' Setting ViewState("CalledFrom") switches fp_FillGrid, the captions and the save and
            ' update messages to check mode for later postbacks too.
            ViewState("CalledFrom") = "Check"
            Dim CheckNo As String = Request.QueryString("CheckNo")
            Dim ApTransID As String = Request.QueryString("ApTransID")
            ' With a check number, an AP transaction ID or a stored ApTransactionID, the panel is
            ' set up for that check. Amount and CheckID are read by APTransactionID, the CheckID
            ' is kept for fp_SaveSchedule, and number and amount are shown only when the amount is
            ' above zero. Otherwise the memorized checks list is shown.
            If CheckNo <> "" Or ViewState("ApTransactionID") IsNot Nothing Or ApTransID <> "" Then
                Enable_DisableElements(CStr(ViewState("CalledFrom")))
                ' to view amount field stored at APTransactionDetials afterremove check
                Dim AcAmount As String = gf_ExecuteQueryScalar("SELECT Amount FROM CheckDetails WHERE APTransactionID='" & Replace(ApTransID, "'", "''") & "';", CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                Dim CheckGuid As String = gf_ExecuteQueryScalar("SELECT CheckID FROM CheckDetails WHERE APTransactionID='" & Replace(ApTransID, "'", "''") & "';", CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                If AcAmount.Trim = "" Then
                    AcAmount = "0"
                End If
                If CheckGuid.Trim <> "" Then
                    ViewState("CheckId") = CheckGuid
                End If
                If CDbl(AcAmount) > 0 Then
                    txtInvoice.Text = CheckNo
                    txtAmount.Text = Format(AcAmount, "Currency")
                End If
                ' The edit Close link closes the popup window in the browser.
                lnkEditClose.Attributes.Add("onclick", "javascript:window.close()")
            Else
                fp_HideShowControls("HIDE_EDIT_PANEL")
                fp_FillGrid()
                lnkOptions.Visible = False
            End If
        ElseIf Request.QueryString("CalledFrom") = "Bills" Then
            ' Bill mode follows check mode but keys on VBID. The credit amount and bill number are
            ' read for that ID, and VBID is kept in ViewState for fp_SaveSchedule to use as the
            ' TransactionID.
            ViewState("CalledFrom") = "Bill"
            Dim VBNo As String = Request.QueryString("VBNo")
            Dim VBID As String = Request.QueryString("VBID")
            If VBNo <> "" Or ViewState("VBID") IsNot Nothing Or VBID <> "" Then
                Enable_DisableElements(CStr(ViewState("CalledFrom")))
                ' To view amount field stored at APTransactionDetials after remove vb
                Dim AcAmount As String = gf_ExecuteQueryScalar("SELECT CreditAmount FROM APTransactionDetails WHERE VendorBillID='" & Replace(VBID, "'", "''") & "' and TransactionType=" & CStr(20), CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                Dim VBBillNumber As String = gf_ExecuteQueryScalar("SELECT BillNumber FROM VendorBill WHERE VendorBillID='" & Replace(VBID, "'", "''") & "';", CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                If AcAmount.Trim = "" Then
                    AcAmount = "0"
                End If
                If CDbl(AcAmount) > 0 Then
                    txtInvoice.Text = VBBillNumber
                    txtAmount.Text = Format(AcAmount, "Currency")
                End If
                ViewState("VBID") = VBID
                lnkEditClose.Attributes.Add("onclick", "javascript:window.close()")
            Else
                fp_HideShowControls("HIDE_EDIT_PANEL")
                fp_FillGrid()
                lnkOptions.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gathers the read, add, update and delete rights for memorized transactions into ViewState.
    ''' All four start allowed and are only restricted when security is on and the user is not
    ''' SUPERVISOR.
    ''' </summary>
    Private Function fp_getUserSecurity() As Boolean
        Dim sSecuritySettings As String
        Dim iChar As Short
        Dim jChar As Short
        Dim aSec(4) As Byte
        ViewState("giMemInv_AllowRead") = True
        ViewState("giMemInv_AllowAddNew") = True
        ViewState("giMemInv_AllowUpdate") = True
        ViewState("giMemInv_AllowDelete") = True


        ' Every flag defaults to 1, so a short or unreadable settings string leaves those rights
        ' allowed.
        For iChar = 0 To 4
            aSec(iChar) = "1"
        Next iChar

        sSecuritySettings = gf_GetSecuritySettings(BQTableID.MemorizedTransactions, CType(Session("gs_UserID"), String), CType(Session("cnGlobal"), OleDbConnection), True, False)
        ' Empty fields between pipes become 1. Three passes are needed because Replace does not
        ' rescan its own output. "1|||0" becomes "1|1||0" after the first pass and "1|1|1|0" after
        ' the second.
        sSecuritySettings = sSecuritySettings.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

        jChar = 0
        ' Every other character is read as one single-digit flag: "1|0|1|0" gives read 1, add 0,
        ' update 1, delete 0. A non-digit keeps the default. Characters past the fifth flag
        ' overrun aSec inside the Try and are ignored.
        For iChar = 0 To Len(Trim(sSecuritySettings)) - 1 Step 2
            Try
                aSec(jChar) = CByte(sSecuritySettings.Substring(iChar, 1))
            Catch

            End Try
            jChar += 1
        Next iChar

        If Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper() <> "SUPERVISOR" Then
            If (aSec(0) = 0) Then ViewState("giMemInv_AllowRead") = False
            If (aSec(1) = 0) Then ViewState("giMemInv_AllowAddNew") = False
            If (aSec(2) = 0) Then ViewState("giMemInv_AllowUpdate") = False
            If (aSec(3) = 0) Then ViewState("giMemInv_AllowDelete") = False
        End If
    End Function
    ''' <summary>
    ''' Without read, the response ends with the permission message; without update or add, the
    ''' Update or Save link is disabled. Delete is enforced per row in gridMI_ItemDataBound.
    ''' </summary>
    Private Sub fp_ImplementSecurities()
        ' implement the security

        If ViewState("giMemInv_AllowRead") = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If
        If ViewState("giMemInv_AllowUpdate") = False Then
            lnkUpdate.Enabled = False
        End If
        If ViewState("giMemInv_AllowAddNew") = False Then
            lnkSave.Enabled = False
        End If

    End Sub
    ''' <summary>
    ''' Relabels the edit panel for checks or bills and hides the notification settings, options
    ''' link and draft box. It also moves the memo label, time stamp and memo box to the same 375px
    ''' top. Any other FromScreen, including an empty one, changes nothing.
    ''' </summary>
    Private Sub Enable_DisableElements(FromScreen As String)

        Select Case FromScreen
            Case "Check"

                lblInvoice.Text = "Check Number"
                pnlNotifySettings.Visible = False
                lnkOptions.Visible = False
                chkProcessAsDraft.Visible = False

                lblMemo.Style("Top") = "375px"
                dvTimeStamp.Style("Top") = "375px"
                txtMemo.Style("Top") = "375px"
                optProcessedBy.Text = "Check will be processed by:"
                gridMI.Columns(1).HeaderText = "Check Number"
                gridMI.Columns(2).HeaderText = "Payee"
                gridMI.Columns(3).HeaderText = "Bank Account"
            Case "Bill"

                lblInvoice.Text = "Bill Number"
                pnlNotifySettings.Visible = False
                lnkOptions.Visible = False
                chkProcessAsDraft.Visible = False

                lblMemo.Style("Top") = "375px"
                dvTimeStamp.Style("Top") = "375px"
                txtMemo.Style("Top") = "375px"
                optProcessedBy.Text = "Bill will be processed by:"
                gridMI.Columns(1).HeaderText = "Bill Number"
                gridMI.Columns(2).HeaderText = "Name"
                gridMI.Columns(3).HeaderText = "Ref"
        End Select
    End Sub

    ''' <summary>
    ''' Renames the headers of the placeholder columns that fp_FillGrid fills in check or bill mode.
    ''' For bills, column 3 is hidden because fp_FillGrid leaves ClientID empty there, and the bill
    ''' reference heads column 2.
    ''' </summary>
    Private Sub ChangeGridColumns(FromScreen As String)
        Select Case FromScreen
            Case "Check"
                gridMI.Columns(1).HeaderText = "Check Number"
                gridMI.Columns(2).HeaderText = "Payee"
                gridMI.Columns(3).HeaderText = "Bank Account"
                lnkInvoice.ToolTip = "View Memorized Checks"
            Case "Bill"
                optProcessedBy.Text = "Bill will be processed by:"
                gridMI.Columns(1).HeaderText = "Bill Number"
                gridMI.Columns(3).Visible = False
                gridMI.Columns(2).HeaderText = "Ref"
                lnkInvoice.ToolTip = "View Memorized Bills"
        End Select

    End Sub
#End Region


End Class
