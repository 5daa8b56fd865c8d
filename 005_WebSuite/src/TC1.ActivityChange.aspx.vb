' Handles part of a time-entry page. It locks the entry controls for a read-only mode, marks the
' grid rows that are linked to a vendor bill, and refills an activity's custom fields when the
' activity code changes. The vendor-bill routine pairs the row data in f_dt with the gridTE items
' by position. It queries bill numbers using the filter saved in Session("TCSV_Where") and caches
' them in Session("dt_VB"). The activity handler fills an empty classification first, then reads
' the activity's six Other columns into txtOther1 to txtOther6. How each field is written depends
' on its type, held in Session, and on the hidden field that records which text fields the user
' edited by hand.
Imports System
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic
Imports BQAccounting2017
Imports System.Web.HttpContext
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports System.Globalization.CultureInfo
Imports System.Web.HttpServerUtility
Imports System.Web.UI.Page
Imports WebSuite.WebSuite_UserControl

Partial Class TC1_AJAX
    Inherits System.Web.UI.Page

#Region " Controls "

    Protected WithEvents lnkAttachFiles As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDelete As System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtEmpProj As System.Web.UI.WebControls.TextBox
    Protected WithEvents pnlMain As System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Declared as an Image, so DisableControlsDCAA cannot switch it off through Enabled and blocks
    ''' its clicks with a client-side script attribute instead.
    ''' </summary>
    Protected WithEvents lstcmbEmp2 As System.Web.UI.WebControls.Image
    ''' <summary>
    ''' Carries the pipe-separated Cn-Yes/Cn-No flags that txtActivity_TextChanged reads to decide
    ''' which text custom fields it may overwrite.
    ''' </summary>
    Protected WithEvents hdnTrackManuallyCustomChange As System.Web.UI.WebControls.HiddenField
#End Region

    ''' <summary>
    ''' Puts the page into a read-only state that still allows attachments: deleting is turned off,
    ''' the attach link is switched on, and the timestamp memo and the main panel are disabled.
    ''' </summary>
    Protected Sub DisableControlsDCAA()
        lnkDelete.Enabled = False
        lnkAttachFiles.Enabled = True
        memoTimeStamp.Disabled = True
        ' An onclick handler that returns false makes the browser cancel the click, so these three
        ' controls stay visible but do nothing when clicked.
        lstcmbEmp2.Attributes.Add("onclick", "javascript:return false;")
        lstActivity.Attributes.Add("onclick", "javascript:return false;")
        lstClassification.Attributes.Add("onclick", "javascript:return false;")
        ' Panel.Enabled = False makes the controls inside the panel render as disabled too,
        ' because ASP.NET controls inherit their container's disabled state.
        pnlMain.Enabled = False
    End Sub

    ''' <summary>
    ''' Shows a vendor-bill icon with a tooltip and a double-click link on each grid row whose time
    ''' entry has a VendorBillID, and hides the icon on rows that have none.
    ''' </summary>
    Public Sub fp_Bind_VendorBillImage()
        ' Without the time-entry rows there is nothing to pair with the grid items, so the method
        ' returns before touching ViewState or the database.
        If f_dt Is Nothing Then Exit Sub
        ' The filter is copied into ViewState only as a working value for this call; it is set
        ' back to Nothing at the end of the method.
        ViewState("TCSV_WHERE_CONDITION") = Session("TCSV_Where")
        ' Both query-string values must be present and non-empty before the invoice condition is
        ' stripped; otherwise the saved filter is used unchanged.
        If Request.QueryString("ShowTimeEntryDetails") IsNot Nothing AndAlso Request.QueryString("ShowTimeEntryDetails") <> "" AndAlso Request.QueryString("InvoiceNo") IsNot Nothing AndAlso Request.QueryString("InvoiceNo") <> "" Then
            ' Rebuilds the invoice clause in the same text form it takes inside the saved filter,
            ' with single quotes doubled, so an invoice AB'1 becomes 'AB''1'.
            Dim l_st_InvCondition As String = "AND TransactionTable.TransactionInvNum='" & Request.QueryString("InvoiceNo").Replace("'", "''") & "'"
            ' The (?!') lookahead stops a match on a longer invoice value. For invoice A, the text
            ' TransactionInvNum='A' also starts TransactionInvNum='A''B', but there the next
            ' character is a quote, so that clause is left in place.
            ViewState("TCSV_WHERE_CONDITION") = Regex.Replace(ViewState("TCSV_WHERE_CONDITION").ToString(), Regex.Escape(l_st_InvCondition) & "(?!')", "")
        End If
        Dim l_i As Integer = 0
        Dim l_imgVendorBill As Image
        Dim l_str As String = ""
        Dim l_st_tevnm As String = ""
        l_st_tevnm = ""
        Dim l_VendorBill_dt As DataTable
        ' Fetches the bill number for each vendor bill linked to the time entries selected by the
        ' same filter, narrowed further by the employee filter held in Session("gs_EmpFilter").
        l_st_tevnm = "SELECT TimeEntry.VendorBillID, VendorBill.BillNumber FROM TimeEntry INNER JOIN VendorBill ON "
        l_st_tevnm &= " TimeEntry.VendorBillID = VendorBill.VendorBillID "
        l_st_tevnm += ViewState("TCSV_WHERE_CONDITION") & " AND (TimeEntry.VendorBillID IS NOT NULL) " & Session("gs_EmpFilter") & ";"
        ' Runs against the connection stored in Session("cnGlobal"); the resulting table is looked
        ' up below for each row rather than queried once per row.
        l_VendorBill_dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), l_st_tevnm, True)
        ' Keeps the bill table in Session under dt_VB so the lookup result outlives this request.
        Session("dt_VB") = l_VendorBill_dt
        Dim l_view_rows As DataRow()
        Dim l_st_BillNo As String = ""
        ' Row i of f_dt is matched with grid item i by position; the loop stops as soon as the
        ' grid has no item at that index, so extra data rows are ignored.
        For l_i = 0 To f_dt.Rows.Count - 1
            If (gridTE.Items.Count = l_i) Then Exit For
            ' FindControl returns Nothing when the item has no control with this ID, which is why
            ' both branches below check for it before using it.
            l_imgVendorBill = gridTE.Items(l_i).FindControl("imgVendorBill")
            If (Not IsDBNull(f_dt.Rows(l_i)("VendorBillID"))) Then

                l_str = f_dt.Rows(l_i)("VendorBillID").ToString
                If Not l_VendorBill_dt Is Nothing AndAlso l_VendorBill_dt.Rows.Count > 0 Then
                    ' DataTable.Select takes a filter expression, so the ID is compared as a
                    ' quoted string literal; only the first match supplies the bill number.
                    l_view_rows = l_VendorBill_dt.Select("VendorBillID='" & l_str & "'")
                    If Not l_view_rows Is Nothing AndAlso l_view_rows.Length > 0 Then
                        ' Concatenating with an empty string turns a DBNull BillNumber into an
                        ' empty string instead of raising an error.
                        l_st_BillNo = l_view_rows(0)("BillNumber") & ""
                    End If
                End If
                If l_imgVendorBill IsNot Nothing Then
                    ' The tilde path is resolved against the application root by the Image control
                    ' when it renders.
                    l_imgVendorBill.ImageUrl = "~/Theme/CustomImages/vendorlink_14x14.png"
                    ' The tooltip wording takes the vendor label from
                    ' Session("gs_VendorCusLabels_0"), e.g. "Linked to a Vendor Bill No. 1002"
                    ' when that label is Vendor.
                    l_imgVendorBill.ToolTip = "Linked to a " & Session("gs_VendorCusLabels_0") & " Bill No. " & l_st_BillNo
                    ' The popup is opened under the window name VendorBills, so repeated
                    ' double-clicks reuse the same browser window, and focus brings it to the
                    ' front.
                    l_imgVendorBill.Attributes.Add("ondblclick", "javascript:var Nwnd= window.open('../VendorBills/frmVendorBills.aspx?VendorBillIDFrmOtherScreen=" & f_dt.Rows(l_i)("VendorBillID").ToString & "&VBcaldFrm=TEEL','VendorBills','status=0,top=200,left=50,toolbar=0,width=940,height=500,scrollbars=1,resizable=0');Nwnd.focus();")
                End If
            Else
                If l_imgVendorBill IsNot Nothing Then
                    ' Hides the icon and drops any double-click handler set on this image earlier,
                    ' so rows with no bill show nothing and open nothing.
                    DirectCast(gridTE.Items(l_i).FindControl("imgVendorBill"), Image).Visible = False
                    l_imgVendorBill.Attributes.Remove("ondblclick")
                End If
            End If
        Next
        ' Clears the working filter so it is not saved into the page's view state.
        ViewState("TCSV_WHERE_CONDITION") = Nothing
    End Sub

    ''' <summary>
    ''' Runs when the activity code text changes; it fills the classification if empty and then
    ''' copies the activity's custom values into the six Other text boxes.
    ''' </summary>
    Protected Sub txtActivity_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtActivity.TextChanged

        Dim l_dr_Activity As IDataReader = Nothing
        Dim l_str_select_command As String = String.Empty
        Dim l_str_UID As String
        Dim l_str_UID2 As String
        Dim l_str_Classi As String

        l_str_UID = ""
        l_str_UID2 = ""
        ' Called before the Session("OtherNTypeAct") values are read below.
        fp_GetCustomLabelAndTypes_CustomFields()
        ' Picks which of the two project/employee boxes is passed as the first and second key.
        ' Indexes 0 and 2 use txtEmpProj then txtEmpProj2, and index 1 swaps them. Any other index
        ' leaves both keys empty.
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            l_str_UID = txtEmpProj.Text.Trim
            l_str_UID2 = txtEmpProj2.Text.Trim
        ElseIf cmbViewBy.SelectedIndex = 1 Then
            l_str_UID = txtEmpProj2.Text.Trim
            l_str_UID2 = txtEmpProj.Text.Trim
        End If
        ' A classification the user has already entered is kept; lookups happen only when the box
        ' is blank.
        If txtClassification.Text.Trim = "" Then
            ' The SFS classification lookup is tried first, and gf_GetClassification is used only
            ' when it returns an empty string.
            l_str_Classi = gf_CheckSFSClassification(l_str_UID2, txtActivity.Text.Trim, l_str_UID)
            If l_str_Classi = "" Then
                If cmbViewBy.SelectedIndex = 1 Then
                    txtClassification.Text = gf_GetClassification(txtClassification.Text.Trim, l_str_UID2, l_str_UID)
                Else
                    txtClassification.Text = gf_GetClassification(txtClassification.Text.Trim, l_str_UID2, l_str_UID)
                End If
            Else
                txtClassification.Text = l_str_Classi
            End If
        End If


        Dim strManualCustomChange As String = hdnTrackManuallyCustomChange.Value  'Track BGV custom field manual change by user
        ' One flag per custom field, in order: slot 0 is C1 and slot 5 is C6. Only the exact value
        ' "Cn-No" lets the activity value overwrite a text field; anything else keeps what the
        ' user typed. Example: C1-No|C2-Yes|C3-No|C4-No|C5-No|C6-No refills fields 1, 3, 4, 5 and
        ' 6 and keeps field 2. An empty value, as the page starts before its first save, counts
        ' as no manual change (the value a save resets to); other missing slots keep the user's text.
        If strManualCustomChange = "" Then strManualCustomChange = "C1-No|C2-No|C3-No|C4-No|C5-No|C6-No"
        ' Splits on the pipe, so slot n holds the flag for custom field n+1 in the order the
        ' hidden field lists them.
        Dim l_ArrayManualCustomChange As String() = strManualCustomChange.Split("|")
        ' Growing the array to six slots lets the checks below read indexes 0 to 5 without going
        ' out of range, e.g. "C1-No|C2-No" becomes six slots with the last four set to Nothing.
        ' Flags past the sixth are ignored.
        If l_ArrayManualCustomChange.Length < 6 Then ReDim Preserve l_ArrayManualCustomChange(5)


        'Get activities based on activityid as BGV may not be use so
        Try

            ' Looks the activity up by the trimmed code in the text box, with single quotes
            ' doubled so a code containing a quote stays inside the literal.
            l_str_select_command = "SELECT Activity.Other1,Activity.Other2,Activity.Other3,Activity.Other4,Activity.Other5,Activity.Other6 FROM Activity WHERE ActivityID = '" & txtActivity.Text.Trim.Replace("'", "''") & "';"

            l_dr_Activity = gf_ExecuteReader(l_str_select_command, HttpContext.Current.Session("cnGlobal"))
            ' When no activity matches, all six fields keep their current text, but the focus
            ' target is still set below.
            If l_dr_Activity.Read() Then

                ' Each field is handled according to its type from Session. Text types obey the
                ' manual-change flag. Numeric and Date keep a valid existing value and otherwise
                ' copy or clear. Currency always copies or clears. Any other type leaves the field
                ' untouched.
                Select Case Session("Other1TypeAct")
                    Case "String", "Text", ""
                        If l_ArrayManualCustomChange(0) = "C1-No" Then
                            txtOther1.Text = l_dr_Activity("Other1") & ""
                        End If
                    ' The manual-change flag is not consulted for numbers: a value such as 12.5
                    ' already in the box is kept, while a value such as abc is replaced.
                    Case "Numeric"
                        If txtOther1.Text <> "" Then
                            If Not IsNumeric(txtOther1.Text) Then
                                ' Reads the field's type for the Activity Code table from
                                ' CustomLabel again; the activity's value is copied only when that
                                ' type is also Numeric, otherwise the box is emptied.
                                txtOther1.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other1'", HttpContext.Current.Session("cnGlobal")) & "" = "Numeric", l_dr_Activity("Other1") & "", "")
                            End If
                        Else
                            txtOther1.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other1'", HttpContext.Current.Session("cnGlobal")) & "" = "Numeric", l_dr_Activity("Other1") & "", "")
                        End If
                    ' Same rule as Numeric but tested with IsDate, so existing text that parses as
                    ' a date survives and anything else is replaced or cleared.
                    Case "Date"
                        If txtOther1.Text <> "" Then
                            If Not IsDate(txtOther1.Text) Then
                                txtOther1.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other1'", HttpContext.Current.Session("cnGlobal")) & "" = "Date", l_dr_Activity("Other1") & "", "")
                            End If
                        Else
                            txtOther1.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other1'", HttpContext.Current.Session("cnGlobal")) & "" = "Date", l_dr_Activity("Other1") & "", "")
                        End If
                    ' Currency is overwritten on every change of activity, whatever the user
                    ' typed, as long as CustomLabel also lists the field as Currency; otherwise it
                    ' is cleared.
                    Case "Currency"
                        txtOther1.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other1'", HttpContext.Current.Session("cnGlobal")) & "" = "Currency", l_dr_Activity("Other1") & "", "")
                End Select

                ' Field 2 follows the same rules as field 1, reading flag slot 1 and the Other2
                ' column.
                Select Case Session("Other2TypeAct")
                    Case "String", "Text", ""
                        If l_ArrayManualCustomChange(1) = "C2-No" Then
                            txtOther2.Text = l_dr_Activity("Other2") & ""
                        End If
                    Case "Numeric"
                        If txtOther2.Text <> "" Then
                            If Not IsNumeric(txtOther2.Text) Then
                                txtOther2.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other2'", HttpContext.Current.Session("cnGlobal")) & "" = "Numeric", l_dr_Activity("Other2") & "", "")
                            End If
                        Else
                            txtOther2.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other2'", HttpContext.Current.Session("cnGlobal")) & "" = "Numeric", l_dr_Activity("Other2") & "", "")
                        End If
                    Case "Date"
                        If txtOther2.Text <> "" Then
                            If Not IsDate(txtOther2.Text) Then
                                txtOther2.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other2'", HttpContext.Current.Session("cnGlobal")) & "" = "Date", l_dr_Activity("Other2") & "", "")
                            End If
                        Else
                            txtOther2.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other2'", HttpContext.Current.Session("cnGlobal")) & "" = "Date", l_dr_Activity("Other2") & "", "")
                        End If
                    Case "Currency"
                        txtOther2.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other2'", HttpContext.Current.Session("cnGlobal")) & "" = "Currency", l_dr_Activity("Other2") & "", "")
                End Select

                ' Field 3 uses flag slot 2 and the Other3 column under the same rules.
                Select Case Session("Other3TypeAct")
                    Case "String", "Text", ""
                        If l_ArrayManualCustomChange(2) = "C3-No" Then
                            txtOther3.Text = l_dr_Activity("Other3") & ""
                        End If
                    Case "Numeric"
                        If txtOther3.Text <> "" Then
                            If Not IsNumeric(txtOther3.Text) Then
                                txtOther3.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other3'", HttpContext.Current.Session("cnGlobal")) & "" = "Numeric", l_dr_Activity("Other3") & "", "")
                            End If
                        Else
                            txtOther3.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other3'", HttpContext.Current.Session("cnGlobal")) & "" = "Numeric", l_dr_Activity("Other3") & "", "")
                        End If
                    Case "Date"
                        If txtOther3.Text <> "" Then
                            If Not IsDate(txtOther3.Text) Then
                                txtOther3.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other3'", HttpContext.Current.Session("cnGlobal")) & "" = "Date", l_dr_Activity("Other3") & "", "")
                            End If
                        Else
                            txtOther3.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other3'", HttpContext.Current.Session("cnGlobal")) & "" = "Date", l_dr_Activity("Other3") & "", "")
                        End If
                    Case "Currency"
                        txtOther3.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other3'", HttpContext.Current.Session("cnGlobal")) & "" = "Currency", l_dr_Activity("Other3") & "", "")
                End Select

                ' Field 4 uses flag slot 3 and the Other4 column under the same rules.
                Select Case Session("Other4TypeAct")
                    Case "String", "Text", ""
                        If l_ArrayManualCustomChange(3) = "C4-No" Then
                            txtOther4.Text = l_dr_Activity("Other4") & ""
                        End If
                    Case "Numeric"
                        If txtOther4.Text <> "" Then
                            If Not IsNumeric(txtOther4.Text) Then
                                txtOther4.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other4'", HttpContext.Current.Session("cnGlobal")) & "" = "Numeric", l_dr_Activity("Other4") & "", "")
                            End If
                        Else
                            txtOther4.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other4'", HttpContext.Current.Session("cnGlobal")) & "" = "Numeric", l_dr_Activity("Other4") & "", "")
                        End If
                    Case "Date"
                        If txtOther4.Text <> "" Then
                            If Not IsDate(txtOther4.Text) Then
                                txtOther4.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other4'", HttpContext.Current.Session("cnGlobal")) & "" = "Date", l_dr_Activity("Other4") & "", "")
                            End If
                        Else
                            txtOther4.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other4'", HttpContext.Current.Session("cnGlobal")) & "" = "Date", l_dr_Activity("Other4") & "", "")
                        End If
                    Case "Currency"
                        txtOther4.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other4'", HttpContext.Current.Session("cnGlobal")) & "" = "Currency", l_dr_Activity("Other4") & "", "")
                End Select
                ' Field 5 uses flag slot 4 and the Other5 column under the same rules.
                Select Case Session("Other5TypeAct")
                    Case "String", "Text", ""
                        If l_ArrayManualCustomChange(4) = "C5-No" Then
                            txtOther5.Text = l_dr_Activity("Other5") & ""
                        End If
                    Case "Numeric"
                        If txtOther5.Text <> "" Then
                            If Not IsNumeric(txtOther5.Text) Then
                                txtOther5.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other5'", HttpContext.Current.Session("cnGlobal")) & "" = "Numeric", l_dr_Activity("Other5") & "", "")
                            End If
                        Else
                            txtOther5.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other5'", HttpContext.Current.Session("cnGlobal")) & "" = "Numeric", l_dr_Activity("Other5") & "", "")
                        End If
                    Case "Date"
                        If txtOther5.Text <> "" Then
                            If Not IsDate(txtOther5.Text) Then
                                txtOther5.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other5'", HttpContext.Current.Session("cnGlobal")) & "" = "Date", l_dr_Activity("Other5") & "", "")
                            End If
                        Else
                            txtOther5.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other5'", HttpContext.Current.Session("cnGlobal")) & "" = "Date", l_dr_Activity("Other5") & "", "")
                        End If
                    Case "Currency"
                        txtOther5.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other5'", HttpContext.Current.Session("cnGlobal")) & "" = "Currency", l_dr_Activity("Other5") & "", "")
                End Select
                ' Field 6 uses flag slot 5 and the Other6 column under the same rules.
                Select Case Session("Other6TypeAct")
                    Case "String", "Text", ""
                        If l_ArrayManualCustomChange(5) = "C6-No" Then
                            txtOther6.Text = l_dr_Activity("Other6") & ""
                        End If
                    Case "Numeric"
                        If txtOther6.Text <> "" Then
                            If Not IsNumeric(txtOther6.Text) Then
                                txtOther6.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other6'", HttpContext.Current.Session("cnGlobal")) & "" = "Numeric", l_dr_Activity("Other6") & "", "")
                            End If
                        Else
                            txtOther6.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other6'", HttpContext.Current.Session("cnGlobal")) & "" = "Numeric", l_dr_Activity("Other6") & "", "")
                        End If
                    Case "Date"
                        If txtOther6.Text <> "" Then
                            If Not IsDate(txtOther6.Text) Then
                                txtOther6.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other6'", HttpContext.Current.Session("cnGlobal")) & "" = "Date", l_dr_Activity("Other6") & "", "")
                            End If
                        Else
                            txtOther6.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other6'", HttpContext.Current.Session("cnGlobal")) & "" = "Date", l_dr_Activity("Other6") & "", "")
                        End If
                    Case "Currency"
                        txtOther6.Text = IIf(gf_ExecuteQueryScalar("SELECT cFieldType FROM CustomLabel WHERE cTablename='Activity Code' AND cFieldName='Other6'", HttpContext.Current.Session("cnGlobal")) & "" = "Currency", l_dr_Activity("Other6") & "", "")
                End Select
            End If

            ' The reader is closed as soon as all six columns have been read; the Finally block
            ' calls the same close routine again on every path.
            gp_CloseReader(l_dr_Activity)
            ' Focus moves to the description box only when the lookup completes without an
            ' exception.
            Session("gs_TC1FocusID") = "txtTEDescription"
        Catch l_ex As Exception
            ' Any failure ends the handler silently, keeping whatever fields were already written
            ' before the error, and the Finally block still runs.
            Exit Sub
        Finally
            ' Runs on both the normal and the error path, so the reader is handed to
            ' gp_CloseReader even when an exception occurred.
            gp_CloseReader(l_dr_Activity)
            l_str_select_command = Nothing

        End Try
    End Sub


End Class
