' Code-behind for an expense log page. It reacts to edits in the employee/project (or
' vendor/project) boxes by configuring the shared obj_GetDataTable helper and caching lookup
' tables in session for the AJAX search controls. It also checks required fields, turns editing
' controls on and off, answers a client callback about expense memos, and decorates grid rows with
' vendor bill links, check numbers and billing colours. cmbViewBy.SelectedIndex decides the box
' roles: for 0 and 2, txtEmpProj holds the employee or vendor and txtEmpProj2 the project, and
' index 1 swaps them. Session carries the shared state, including the connection "cnGlobal", the
' user ID and the "gs_ELFocusID" focus target that several methods set.
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports System.Web
Imports System.Web.UI.WebControls
Partial Public Class EL1
    Inherits BasePage
    Implements System.Web.UI.ICallbackEventHandler

#Region " Web Form Designer Generated Code "

    ''' <summary>
    ''' Written by RaiseCallbackEvent and returned by GetCallbackResult during the same callback
    ''' request. When the expense ID matches PreviousExpID it is never assigned, so the callback
    ''' returns Nothing.
    ''' </summary>
    Private fs_callBackResponse As String

    ''' <summary>
    ''' With name matching off, only copies the project name text into its tooltip. With it on and
    ''' the view index other than 1, swaps the two boxes: txtEmpProj2 "P100" and txtProjectName
    ''' "Main St" become "Main St" and "P100".
    ''' </summary>
    Private Sub fp_SetByProjectName()
        If Not chkMatchByName.Checked Then
            txtProjectName.ToolTip = txtProjectName.Text
            Exit Sub
        End If

        ' Both trimmed values are captured before either box is written, so the swap uses the
        ' original contents of each.
        Dim lvCustomerID, lvCustomerName As String
        lvCustomerID = txtEmpProj2.Text.Trim
        lvCustomerName = txtProjectName.Text.Trim
        ' The empty branch leaves both boxes unchanged when the view index is 1.
        If cmbViewBy.SelectedIndex = 1 Then
        Else
            txtEmpProj2.Text = lvCustomerName
            txtEmpProj2.ToolTip = lvCustomerName
            txtProjectName.Text = lvCustomerID
        End If
    End Sub

    ''' <summary>
    ''' Locks the amount, units, paid/reimbursable flags and currency fields; nothing in this method
    ''' restores them.
    ''' </summary>
    Protected Sub DisableIfLinkedToAP()
        txtForeignCost.Enabled = False
        txtUnits.Enabled = False
        chkPaid.Enabled = False
        chkReimb.Enabled = False
        ddELCurrency.Enabled = False
        txtCurrencyMultiplier.Enabled = False
    End Sub

    ''' <summary>
    ''' Reopens the edit panel, attachments, timestamp memo and grid column 25, the last only while
    ''' the grid is visible.
    ''' </summary>
    Protected Sub EnableControlsDCAA()
        'give the ability to all user to edit any project in EL

        'Enabling all controls
        pnlEdit.Enabled = True
        lnkAttachFiles.Enabled = True
        memoTimeStamp.Disabled = False

        If gridEL.Visible = True Then
            gridEL.Columns(25).Visible = True
        End If

        ' Save is enabled unless AllowSave_DCAA is present and False; a missing value counts as
        ' allowed.
        If ViewState("AllowSave_DCAA") IsNot Nothing AndAlso ViewState("AllowSave_DCAA") = False Then
            'DO nothing
        Else
            lnkSave.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Not an exact mirror of EnableControlsDCAA: it also disables Delete, which the enable method
    ''' does not touch.
    ''' </summary>
    Protected Sub DisableControlsDCAA()
        'disabling all controls
        lnkDelete.Enabled = False
        lnkAttachFiles.Enabled = False
        memoTimeStamp.Disabled = True

        ' Returning false from the client click handler cancels the click, so these lists cannot
        ' be changed in the browser; EnableControlsDCAA does not remove these attributes.
        lstcmbEmp2.Attributes.Add("onclick", "javascript:return false;")
        lstExpense.Attributes.Add("onclick", "javascript:return false;")
        lstClassification.Attributes.Add("onclick", "javascript:return false;")

        pnlEdit.Enabled = False
        lnkSave.Enabled = False
    End Sub

    ''' <summary>
    ''' Checks the first box, the second box, then the expense ID, and stops at the first one that
    ''' is blank after trimming. It registers a modal alert and stores that control's ID in
    ''' gs_ELFocusID. It returns True only when all three are filled.
    ''' </summary>
    Private Function ff_CheckELRequiredFields() As Boolean

        Dim ls_Alert, ls_empproj, ls_empproj2, ls_exp As String

        ls_Alert = ""
        ls_empproj = txtEmpProj.Text.Trim()
        ls_empproj2 = txtEmpProj2.Text.Trim()
        ls_exp = txtExpense.Text.Trim()

        If ls_empproj = ls_Alert Then
            ' All three alerts use the key "Alert Message" for type EL1, so ASP.NET registers at
            ' most one of them per request.
            Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Please enter required fields.'); </script>")
            Session.Item("gs_ELFocusID") = "txtEmpProj"
            ff_CheckELRequiredFields = False
            Exit Function
        End If

        If ls_empproj2 = ls_Alert Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Please enter required fields.'); </script>")
            Session.Item("gs_ELFocusID") = "txtEmpProj2"
            ff_CheckELRequiredFields = False
            Exit Function
        End If

        If ls_exp = ls_Alert Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Please enter Expense ID first.'); </script>")
            Session.Item("gs_ELFocusID") = "txtExpense"
            ff_CheckELRequiredFields = False
            Exit Function
        End If

        'this function is used to check the EL entry has been filled completly or not.
        Return True
    End Function

    ''' <summary>
    ''' Handles both boxes. It maps them to employee and project by view mode and moves focus to the
    ''' next field. It then loads security settings from session into obj_GetDataTable, rebuilds the
    ''' cached lookup tables and saves display settings. Last come the optional project name lookup,
    ''' default classification, currency reset, self-approval lock and grid refresh.
    ''' </summary>
    Protected Sub txtEmpProj_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEmpProj.TextChanged, txtEmpProj2.TextChanged
        Dim ls_CustomerID As String = ""
        Dim ls_ClassificationText As String = ""

        ' Views 0 (employee) and 2 (vendor) read the employee from txtEmpProj; otherwise the roles
        ' swap. ls_CustomerID always ends up holding the project box.
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then 'by employee or Vendor
            obj_GetDataTable.CurrentEmployeeID = txtEmpProj.Text
            obj_GetDataTable.CurrentProjectID = txtEmpProj2.Text
            ls_CustomerID = txtEmpProj2.Text

            ' Focus moves from the first box to the second and from the second to the expense ID
            ' field.
            If sender IsNot Nothing Then
                If CType(sender, TextBox).ID = "txtEmpProj" Then
                    Session.Item("gs_ELFocusID") = "txtEmpProj2"
                Else
                    Session.Item("gs_ELFocusID") = "txtExpense"
                End If
            End If

        Else
            obj_GetDataTable.CurrentEmployeeID = txtEmpProj2.Text
            obj_GetDataTable.CurrentProjectID = txtEmpProj.Text
            ls_CustomerID = txtEmpProj.Text

            If CType(sender, TextBox).ID = "txtEmpProj" Then
                Session.Item("gs_ELFocusID") = "txtEmpProj2"
            Else
                Session.Item("gs_ELFocusID") = "txtExpense"
            End If

        End If

        obj_GetDataTable.CurrentUserLoggedIn = CType(Session("gs_UserID"), String)
        obj_GetDataTable.EmpFilter = CStr(Session("gs_EmpFilter"))
        obj_GetDataTable.FiltersONOFF = chkFilters.Checked
        obj_GetDataTable.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
        ' Falls back to 1000 rows when no limit is stored in session.
        If Session("MaximumRecords") IsNot Nothing Then
            obj_GetDataTable.MaximumRecords = CInt(Session("MaximumRecords"))
        Else
            obj_GetDataTable.MaximumRecords = 1000
        End If
        ' Project control defaults to on and is recomputed only when the project box for the
        ' current view is non-empty.
        Session("UseProjectCtrl") = True
        If cmbViewBy.SelectedIndex = 1 Then
            If txtEmpProj.Text <> "" Then
                Session("UseProjectCtrl") = mdlTimeExpense.gf_IsProjectControlON(txtEmpProj.Text.Trim, CType(Session("cnGlobal"), OleDbConnection))
            End If
        Else
            If txtEmpProj2.Text <> "" Then
                Session("UseProjectCtrl") = mdlTimeExpense.gf_IsProjectControlON(txtEmpProj2.Text.Trim, CType(Session("cnGlobal"), OleDbConnection))
            End If
        End If
        obj_GetDataTable.ProjectControl = CBool(Session("UseProjectCtrl"))
        obj_GetDataTable.SkipEmployeeControl = Session("giEL_SkipEmployeeControl")
        obj_GetDataTable.ProjectControlOnEmployeeControl = Session("giEL_ApplyPConEC")
        obj_GetDataTable.GetAllEmployeeData = Session("giELReadAllEmpData")
        obj_GetDataTable.EmployeeManagerSecurity = Session("gi_ELAllow_RUD_EmpMNGR")
        obj_GetDataTable.ProjectManagerSecurity = Session("gi_ELAllow_RUD_ProjMgrOnly")
        ' Each table is cached in session for the AJAX search controls. The EmpVen and Projects
        ' lists receive the view index, the other calls pass 999, and the extra "ByProjectName"
        ' table serves name-based project matching.
        Session.Item("ExpEmpVenTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", cmbViewBy.SelectedIndex, True)
        Session.Item("ExpEmployeeTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999, True)
        Session.Item("ExpVendorTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999, True)
        Session.Item("ExpProjectTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", cmbViewBy.SelectedIndex, True)
        Session.Item("ExpenseTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Expenses, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999, True)

        Session.Item("ExpProjectNameTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "ByProjectName", 999, True)

        Call fp_SaveDisplaySettings() 'must save display settings here for ajax Search controls

        ' When the hidden field posts 1, the two boxes are checked again, but the project name
        ' lookup runs whether or not the check failed.
        If Request.Form("HdnDoPostBKtxtEmpProj2") = 1 Then

            Dim ls_Alert, ls_empproj, ls_empproj2 As String

            ls_Alert = ""
            ls_empproj = txtEmpProj.Text.Trim()
            ls_empproj2 = txtEmpProj2.Text.Trim()

            If ls_empproj = ls_Alert Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Please enter required fields.'); </script>")
                Session.Item("gs_ELFocusID") = "txtEmpProj"
            ElseIf ls_empproj2 = ls_Alert Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Please enter required fields.'); </script>")
                Session.Item("gs_ELFocusID") = "txtEmpProj2"
            End If

            ' Looks up by the project ID chosen above for the view mode; single quotes are doubled
            ' so the ID stays inside the SQL literal.
            txtProjectName.Text = gf_ExecuteQueryScalar("SELECT ProjectName FROM Project WHERE ProjectID = '" & ls_CustomerID.Replace("'", "''") & "';", HttpContext.Current.Session("cnGlobal"))
        End If

        ' A classification is filled in only when the box is blank, so a typed value is kept.
        ' ff_CheckEFSClassification is tried first. If it gives nothing, gf_GetClassification
        ' receives the project ID before the employee ID in both view modes.
        If txtClassification.Text.Trim = "" Then
            ls_ClassificationText = ff_CheckEFSClassification()
            If ls_ClassificationText = "" Then
                If cmbViewBy.SelectedIndex = 1 Then
                    txtClassification.Text = mdlTimeExpense.gf_GetClassification(ls_ClassificationText.Trim, txtEmpProj.Text.Trim, txtEmpProj2.Text.Trim)
                Else
                    txtClassification.Text = mdlTimeExpense.gf_GetClassification(ls_ClassificationText.Trim, txtEmpProj2.Text.Trim, txtEmpProj.Text.Trim)
                End If
            Else
                txtClassification.Text = ls_ClassificationText
            End If
        End If

        ' Currency is cleared and reloaded only when the first box changed, using whichever box
        ' holds the employee or vendor in this view.
        If CType(sender, TextBox).ID = "txtEmpProj" Then
            ddELCurrency.Text = ""
            If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
                fp_GetEmployeeVendorCurrency(txtEmpProj.Text.Trim)
            Else
                fp_GetEmployeeVendorCurrency(txtEmpProj2.Text.Trim)
            End If
        End If

        ' Concatenating "" turns a missing ViewMode into an empty string, so ToUpper cannot fail
        ' on Nothing.
        If (Session("ViewMode") & "".ToString).ToUpper = "NEW" Then
            'by default "Approved" checkbox should be disabled and unchecked when "Approve my own expense entries" system setting is false.
            If Session("gb_SecurityOn") = True Then
                If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
                    ' The user ID comparison ignores case. The approval controls lock only when
                    ' the entered employee is the signed-in user and self-approval is off. "And"
                    ' evaluates both sides.
                    If (txtEmpProj.Text.ToUpper = Session("gs_UserID").ToString().ToUpper()) And Session("gi_ELAllowApproveMyExpenseEntries") = False Then
                        chkApproved.Checked = False
                        chkApproved.Enabled = False
                        lnkApprove.Enabled = False
                    End If
                Else
                    If (txtEmpProj2.Text.ToUpper = Session("gs_UserID").ToString().ToUpper()) And Session("gi_ELAllowApproveMyExpenseEntries") = False Then
                        chkApproved.Checked = False
                        chkApproved.Enabled = False
                        lnkApprove.Enabled = False
                    End If
                End If
            End If
        End If

        ' In view mode, the grid reloads at its current page when the dashboard flag is empty or
        ' when both it and FromSearch read "False". If the flag is "False" but FromSearch does
        ' not, the filter is set to "Show All" instead. A "True" flag does neither.
        If ViewState("FromSearch") = False Then
            If (Session("ViewMode") & "".ToString).ToUpper = "VIEW" Then
                'apply last filters
                If String.IsNullOrEmpty(ViewState("DashBoard_ShowSubmittedTime")) OrElse (ViewState("DashBoard_ShowSubmittedTime") = "False" AndAlso ViewState("FromSearch") = "False") Then
                    fp_Refresh(gridEL.CurrentPageIndex)
                ElseIf Not CBool(ViewState("DashBoard_ShowSubmittedTime")) Then
                    ddApplyFilters.SelectedValue = "Show All"
                End If
            End If
        End If

    End Sub

#End Region

#Region "Call Back"
    ''' <summary>
    ''' ASP.NET calls RaiseCallbackEvent first, so this returns the value that method just stored.
    ''' </summary>
    Public Function GetCallbackResult() As String Implements System.Web.UI.ICallbackEventHandler.GetCallbackResult
        Return fs_callBackResponse
    End Function
    Public Sub RaiseCallbackEvent(ByVal eventArgument As String) Implements System.Web.UI.ICallbackEventHandler.RaiseCallbackEvent

        ' The query is skipped when the uppercased argument equals PreviousExpID. Otherwise the
        ' memo is read with the argument as sent, quotes doubled. The reply is "true" for a
        ' non-empty memo and "false" otherwise.
        If Session("PreviousExpID") <> eventArgument.ToUpper() Then
            Dim ls_SelectCmd, ls_memo As String
            ls_SelectCmd = "SELECT Exp_Memo FROM Expense WHERE ExpID = '" & eventArgument.Replace("'", "''") & "';"
            ls_memo = gf_ExecuteQueryScalar(ls_SelectCmd, Session("cnGlobal"))
            If ls_memo <> "" Then
                fs_callBackResponse = "true"
            Else
                fs_callBackResponse = "false"
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Sets the paid date to today whenever the box changes, whether it was checked or unchecked.
    ''' </summary>
    Protected Sub chkPaid_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkPaid.CheckedChanged
        txtddMonthPaid.Text = System.DateTime.Now.Date
    End Sub

    ''' <summary>
    ''' Walks dt and gridEL in step, row i to item i, and stops early if the grid has fewer items.
    ''' Rows linked to a vendor bill get the link icon, a tooltip, a double-click handler that opens
    ''' the bill, and a check number. Other rows with an ELID get the check number of their
    ''' AP-linked entry. Each row is then coloured by its billing status.
    ''' </summary>
    Private Sub fp_Bind_VendorBillImage()

        If dt Is Nothing Then Exit Sub

        Dim i As Int16
        Dim goImageTipVB As System.Web.UI.WebControls.Image = Nothing
        Dim itmx As DataGridItem = Nothing
        Dim ls_ApprovalStatus, ls_VendorBillID, ls_cus, ls_vendorBillNumber, ls_SelectCmd, ds_SelectCmd As String
        Dim objDT As DataTable
        ' These two values are set only on a match and are not reset per row, so a row with no
        ' match in objDT keeps the previous row's bill number and IsSystem value.
        Dim li_IsVendorSystemBill As Int32 = 0
        '------ Vendor Bill Code added here -----
        ls_cus = ""
        ls_VendorBillID = ""
        ls_SelectCmd = ""
        ls_vendorBillNumber = ""

        ' The saved session filter is copied into ViewState for the bill query and cleared again
        ' at the end.
        Me.ViewState("EL_WHERE_CONDITION") = Session("EL_Where")

        ' For an invoice drill-down, the invoice-number clause is removed so bills for all listed
        ' entries are found. Only an exact text match is removed.
        If Request.QueryString("ShowExpenseEntryDetails") IsNot Nothing AndAlso Request.QueryString("ShowExpenseEntryDetails") <> "" _
                 AndAlso Request.QueryString("InvoiceNo") IsNot Nothing AndAlso Request.QueryString("InvoiceNo") <> "" Then
            Me.ViewState("EL_WHERE_CONDITION") = (Me.ViewState("EL_WHERE_CONDITION").ToString.Replace("AND TransactionTable.TransactionInvNum='" & Request.QueryString("InvoiceNo") & "'", ""))
        End If

        ' Joins expense entries to their vendor bills under the saved filter, keeping only linked
        ' entries and applying the session employee filter.
        ls_SelectCmd = "SELECT ExpenseLog.VendorBillID, VendorBill.BillNumber,VendorBill.IsSystem FROM ExpenseLog INNER JOIN VendorBill ON "
        ls_SelectCmd += " ExpenseLog.VendorBillID = VendorBill.VendorBillID "
        ls_SelectCmd += (Me.ViewState("EL_WHERE_CONDITION") & " AND (ExpenseLog.VendorBillID IS NOT NULL) " & Session("gs_EmpFilter") & ";")
        objDT = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), ls_SelectCmd, True)

        For i = 0 To dt.Rows.Count - 1

            If gridEL.Items.Count = i Then
                Exit For
            End If

            goImageTipVB = CType(gridEL.Items(i).FindControl("imgVendorBill"), System.Web.UI.WebControls.Image)

            If IsDBNull(dt.Rows(i).Item("VendorBillID")) = False Then

                ls_VendorBillID = dt.Rows(i).Item("VendorBillID").ToString()

                ' The check number lookup sits inside this test, so linked rows get check numbers
                ' only when the bill query returned rows.
                If objDT IsNot Nothing AndAlso objDT.Rows.Count > 0 Then
                    Dim dr() As DataRow = objDT.Select("VendorBillID='" & ls_VendorBillID & "'")

                    If dr IsNot Nothing AndAlso dr.Length > 0 Then
                        ls_vendorBillNumber = dr(0).Item("BillNumber") & ""
                        If IsDBNull(dr(0).Item("IsSystem")) = False Then li_IsVendorSystemBill = dr(0).Item("IsSystem")
                    End If

                    'Added the code to display CheckNumber field
                    'Show CheckNumber field only when system created bills entries are present...
                    If Session.Item("dtCheckNumbers") IsNot Nothing AndAlso CType(Session.Item("dtCheckNumbers"), System.Data.DataTable).Rows.Count > 0 Then
                        Dim foundRows() As System.Data.DataRow
                        foundRows = CType(Session.Item("dtCheckNumbers"), System.Data.DataTable).Select("VendorBillID='" & ls_VendorBillID & "'")
                        If foundRows IsNot Nothing AndAlso foundRows.Length > 0 Then
                            CType(gridEL.Items(i).FindControl("lblCheckNumber"), Label).Text = foundRows(0)("CheckNumber")
                        End If
                    End If
                    '****************CheckNumber finish********************************

                End If

                ' The icon, tooltip and link are applied only when IsSystem is not -1; such rows
                ' keep the icon as it is.
                If Not goImageTipVB Is Nothing AndAlso Not li_IsVendorSystemBill = -1 Then
                    goImageTipVB.ImageUrl = "~/Theme/CustomImages/vendorlink_14x14.png"
                    goImageTipVB.ToolTip = "Linked to a " & Session("gs_VendorCusLabels_0") & " Bill No: " & ls_vendorBillNumber
                    ' The IDs are URL-encoded and then JavaScript-string-encoded, so they hold up
                    ' both in the query string and inside the script literal.
                    goImageTipVB.Attributes.Add("ondblClick", "javascript:var Nwnd= window.open('../VendorBills/frmVendorBills.aspx?VendorBillIDFrmOtherScreen=" & HttpUtility.JavaScriptStringEncode(HttpUtility.UrlEncode(dt.Rows(i).Item("VendorBillID").ToString())) & "&teVendorID=" & HttpUtility.JavaScriptStringEncode(HttpUtility.UrlEncode(txtEmpProj.Text)) & "&VBcaldFrm=TEEL','EL','status=1,scrollbars=1,resizable=0,width=935, Height=580');Nwnd.focus();")
                End If

            Else
                'Following code added to display CheckNumber field for the linked expense entries to AP 
                If gridEL.Items(i).Cells(2).Text <> "" Then
                    If Session.Item("dtCheckNumbers") IsNot Nothing AndAlso CType(Session.Item("dtCheckNumbers"), System.Data.DataTable).Rows.Count > 0 Then
                        Dim foundRows() As System.Data.DataRow
                        ' Cell 2 supplies the ELID, and only rows that carry an AP transaction are
                        ' matched.
                        foundRows = CType(Session.Item("dtCheckNumbers"), System.Data.DataTable).Select("ELID='" & gridEL.Items(i).Cells(2).Text & "' AND APTransactionID IS NOT NULL")
                        If foundRows IsNot Nothing AndAlso foundRows.Length > 0 Then
                            CType(gridEL.Items(i).FindControl("lblCheckNumber"), Label).Text = foundRows(0)("CheckNumber")
                        End If
                    End If
                Else
                    If Not goImageTipVB Is Nothing Then
                        ' Besides the row icon, this also hides the page-level imgVB and lblVB
                        ' whenever a row has neither a bill nor ELID text.
                        imgVB.Visible = False : lblVB.Visible = False
                        CType(gridEL.Items(i).FindControl("imgVendorBill"), System.Web.UI.WebControls.Image).Visible = False
                        goImageTipVB.Attributes.Remove("ondblClick")
                    End If
                End If
            End If

            ' Removing "&nbsp;" turns an empty billing cell into "", which is not "P". A
            ' non-billable row with an empty billing cell is therefore styled Non-Billable.
            ds_SelectCmd = gridEL.Items(i).Cells(13).Text
            ds_SelectCmd = ds_SelectCmd.Replace("&nbsp;", "")

            ls_ApprovalStatus = gridEL.Items(i).Cells(11).Text

            'Check for the Billable Status and set the Color accordingly           
            gridEL.Items(i).ForeColor = gColor_DefaultGridRowTextColor
            ' Cell 11 holds the billable flag and cell 13 the billing status. A non-billable row
            ' counts as Non-Billable only while it is not invoiced ("P"). Otherwise the raw cell
            ' 13 text decides the colour: "N" or an empty cell ("&nbsp;") uses the default colour,
            ' "L" uses the locked colour, and any other value, including "P", is styled as Billed.
            If ls_ApprovalStatus = "N" AndAlso ds_SelectCmd <> "P" Then  'P symbol is for Invoiced 
                gridEL.Items(i).Cells(1).CssClass = "Non-Billable"
            Else
                ls_ApprovalStatus = gridEL.Items(i).Cells(13).Text
                If ls_ApprovalStatus = "N" Or ls_ApprovalStatus = "&nbsp;" Then
                    gridEL.Items(i).ForeColor = gColor_DefaultGridRowTextColor
                ElseIf ls_ApprovalStatus = "L" Then
                    gridEL.Items(i).ForeColor = gColor_LockedGridRowTextColor
                Else
                    gridEL.Items(i).Cells(1).CssClass = "Billed"
                End If
            End If
        Next

        ' Clearing the temporary condition keeps it from being written into the page's view state.
        Me.ViewState("EL_WHERE_CONDITION") = Nothing

    End Sub

End Class
