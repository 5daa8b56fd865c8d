' Drives a time-card page: locking the entry fields, binding and paging the grid, stepping the
' selected row, validating and saving an entry, printing reports and copying and pasting checked
' rows. The grid's selected row is kept in ViewState("ReturnGridSelectedIndex") by the
' Next/Previous handlers and restored by BindGrid after each bind. fp_cmdUpdateClick checks
' ownership, required fields and hours before it calls updateTimeEntry, then refreshes the grid
' and re-checks the selected row. fp_PrintReport builds a report selection formula from the period
' or invoice and from the view, and stores it in Session before printing. LnkPaste_Click works as
' a two-state Copy/Paste link, with ViewState("CopyEntriesClicked") recording which state it is
' in.
Imports System
Imports System.Configuration
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.DataVisualization

Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the TimeEntry rows of the checked grid items, as loaded by
    ''' fp_FillDatasetWithToBeCopiedRows; each load replaces it with a new table.
    ''' </summary>
    Private fdt_PasteTC As DataTable
    ''' <summary>
    ''' Set to True by LnkPaste_Click just before it calls fp_PasteTEntries(Nothing); no other shown
    ''' code assigns it.
    ''' </summary>
    Private fbCopyAsIs As Boolean
    ''' <summary>
    ''' Created on the session connection with an OleDbCommandBuilder attached, so insert, update
    ''' and delete commands can be generated from its single-table TimeEntry select.
    ''' </summary>
    Private fda_CopyPaste As OleDbDataAdapter

    'BQ 72917
    Private Sub fp_LockForEdit(ByVal pIsLocked As Boolean)
        If (pIsLocked = True) Then
            ' Value is a string, so the Boolean is stored as the text "True" or "False".
            hdnIsLocked.Value = True 'Just to know when will a record be in Edit mode. (Required for stopping tab focus.)
            lnkDelete.Enabled = False
            If ((cmbViewBy.SelectedIndex = 0) Or (cmbViewBy.SelectedIndex = 2)) Then
                txtEmpProj2.ReadOnly = True
                lstcmbEmp2.Style.Add("visibility", "hidden")
            ElseIf (cmbViewBy.SelectedIndex = 1) Then
                txtEmpProj.ReadOnly = True
                lstcmbEmp1.Style.Add("visibility", "hidden")
            End If
            txtaHours.ReadOnly = True
            txtTEHours.ReadOnly = True
            txtTEBillRate.ReadOnly = True
            txtTECostRate.ReadOnly = True
            txtTETax1.ReadOnly = True
            txtTETax2.ReadOnly = True
            txtTETax3.ReadOnly = True
            chkBillable.Enabled = False
            chkApproved.Enabled = False
            chkOT.Enabled = False
            chkXtra.Enabled = False
            ddStartTime.Enabled = False
            ddStopTime.Enabled = False
            lstExpenseAccount.Style.Add("visibility", "hidden")
            lstIncomeAccount.Style.Add("visibility", "hidden")
            txtIncomeAccount.ReadOnly = True
            txtExpenseAccount.ReadOnly = True
        Else
            hdnIsLocked.Value = False 'Just to know when will a record be in Edit mode. (Required for stopping tab focus.)
            lnkDelete.Enabled = True
            If ((cmbViewBy.SelectedIndex = 0) Or (cmbViewBy.SelectedIndex = 2)) Then
                txtEmpProj2.ReadOnly = False
                lstcmbEmp2.Style.Add("visibility", "visible")
            ElseIf (cmbViewBy.SelectedIndex = 1) Then
                txtEmpProj.ReadOnly = False
                lstcmbEmp1.Style.Add("visibility", "visible")
            End If
            ' After unlocking, these two lines make both lists visible, whichever view the branch
            ' above handled.
            lstcmbEmp1.Style.Add("visibility", "visible")
            lstcmbEmp2.Style.Add("visibility", "visible")
            txtaHours.ReadOnly = False
            txtTEHours.ReadOnly = False
            txtTEBillRate.ReadOnly = False
            txtTECostRate.ReadOnly = False
            ' Only the unlock path sets Enabled on the cost rate; the lock path sets ReadOnly
            ' only.
            txtTECostRate.Enabled = True
            txtTETax1.ReadOnly = False
            txtTETax2.ReadOnly = False
            txtTETax3.ReadOnly = False
            chkOT.Enabled = True
            chkXtra.Enabled = True
            chkBillable.Enabled = True
            chkApproved.Enabled = True
            ddStartTime.Enabled = True
            ddStopTime.Enabled = True
            lstExpenseAccount.Style.Add("visibility", "visible")
            lstIncomeAccount.Style.Add("visibility", "visible")
            txtIncomeAccount.ReadOnly = False
            txtExpenseAccount.ReadOnly = False
        End If
    End Sub
    ''' <summary>
    ''' Rebinds a grid to pTable and keeps its page index in range, then reselects the gridTE row
    ''' saved by Next/Previous. The restore always targets gridTE, not the grid passed in.
    ''' Exceptions are logged and not rethrown.
    ''' </summary>
    Private Sub BindGrid(ByRef grid As DataGrid, ByRef pTable As DataTable, Optional ByVal pResetGridPageIndex As Boolean = False)
        Try
            grid.DataSource = Nothing
            grid.DataSource = pTable
            If pResetGridPageIndex Then grid.CurrentPageIndex = 0
            ' Items still hold the previous binding here. If that page showed at most one row and
            ' is not the first, the grid steps back one page: the last row deleted on page index 2
            ' leads to binding page index 1.
            If grid IsNot Nothing AndAlso grid.Items.Count <= 1 AndAlso (grid.CurrentPageIndex <= grid.PageCount And grid.CurrentPageIndex > 0) Then
                grid.CurrentPageIndex = grid.CurrentPageIndex - 1
            End If
            ' A nonzero Rows.Count converts to True. With no rows and a page index above 0, the
            ' grid moves back one page before binding, so it is not left on a page past the end.
            If pTable IsNot Nothing AndAlso pTable.Rows.Count Then
                grid.DataBind()
            ElseIf grid.CurrentPageIndex <= grid.PageCount And grid.CurrentPageIndex > 0 Then
                grid.CurrentPageIndex = grid.CurrentPageIndex - 1
                grid.DataBind()
            Else
                grid.DataBind()
            End If

            ' A stored value of -1 means no row was chosen, and the selection is then left as it
            ' is.
            If Me.ViewState("ReturnGridSelectedIndex") IsNot Nothing AndAlso CInt(Me.ViewState("ReturnGridSelectedIndex")) <> -1 Then
                gridTE.SelectedIndex = CInt(Me.ViewState("ReturnGridSelectedIndex"))
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    Protected Sub lnkNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkNext.Click
        fp_MoveNext()
    End Sub

    Protected Sub lnkPrevious_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkPrevious.Click
        fp_MovePrevious()
    End Sub

    ''' <summary>
    ''' Moves the selection up one row within the current page. It unchecks the old row, saves the
    ''' new index in ViewState and reloads the detail fields. With an empty grid, no selection (-1)
    ''' or the first row selected, it only disables Previous.
    ''' </summary>
    Private Sub fp_MovePrevious()
        Dim li_selectedIndex As Integer

        lnkNext.Enabled = True
        li_selectedIndex = gridTE.Items.Count()

        If li_selectedIndex > 0 And gridTE.SelectedIndex > 0 Then
            CType(gridTE.SelectedItem.Cells(0).FindControl("chkSelected"), CheckBox).Checked = False 'Checking the gridTE.SelectedItem in the above 'IF' condition will throw an exception. Therefore in order to uncheck the checkbox without any exception, this code has been written
            gridTE.SelectedIndex -= 1
            Me.ViewState("ReturnGridSelectedIndex") = gridTE.SelectedIndex
            FillTimeEntryDetails("")
        Else
            lnkPrevious.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Moves the selection down one row and always enables Previous. Example: with 5 items, index 2
    ''' goes to 3, and index 4 fails 4 &lt; 4 so Next is disabled. With no selection (-1), row 0 is
    ''' selected.
    ''' </summary>
    Private Sub fp_MoveNext()
        Dim li_selectedIndex As Integer

        lnkPrevious.Enabled = True
        li_selectedIndex = gridTE.Items.Count()

        If li_selectedIndex > 0 And gridTE.SelectedIndex < li_selectedIndex - 1 Then
            If gridTE.SelectedIndex = -1 Then
                gridTE.SelectedIndex = 0
                ' Row 0 becomes the selection, and its checkbox is cleared the same way as when
                ' moving from another row.
                CType(gridTE.SelectedItem.Cells(0).FindControl("chkSelected"), CheckBox).Checked = False 'Checking the gridTE.SelectedItem in the above 'IF' condition will throw an exception. Therefore in order to uncheck the checkbox without any exception, this code has been written
            Else
                CType(gridTE.SelectedItem.Cells(0).FindControl("chkSelected"), CheckBox).Checked = False 'Checking the gridTE.SelectedItem in the above 'IF' condition will throw an exception. Therefore in order to uncheck the checkbox without any exception, this code has been written
                gridTE.SelectedIndex += 1
            End If
            Me.ViewState("ReturnGridSelectedIndex") = gridTE.SelectedIndex
            FillTimeEntryDetails("")
        Else
            lnkNext.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Validates the edit fields and saves the current time entry. A Nothing sender marks a call
    ''' from code: it sets lb_isSub, skips the empty-TEID check and leaves the edit panel open.
    ''' Validation order is ownership, required fields, hours text, numeric hours, then zero hours;
    ''' any failure exits before updateTimeEntry.
    ''' </summary>
    Private Sub fp_cmdUpdateClick(ByVal sender As Object)
        Dim lb_DoWeHaveDescription As Boolean
        Dim ldbl_ahours As Double
        Dim lb_isSub As Boolean

        If sender Is Nothing Then lb_isSub = True

        ' A user click with no record loaded (empty TEID) returns silently.
        If sender IsNot Nothing AndAlso Me.txtTEID.Text.Trim.Equals(String.Empty) = True Then Exit Sub

        'DCAA Compliant Time Setting 
        If Me.ViewState("DCAA_Compliant") = True OrElse Session("giTE_SelfEditingOnly") = True Then
            ' The employee ID is in txtEmpProj except in view 1, where it is in txtEmpProj2. Under
            ' DCAA or self-editing only a user may update only their own entries, as on Save; only
            ' DCAA shows an alert.
            If cmbViewBy.SelectedIndex <> 1 Then
                If Session("gs_UserID") <> Me.txtEmpProj.Text.Trim Then
                    If Me.ViewState("DCAA_Compliant") = True Then
                        Alert.Show("DCAA Compliant setting is enabled in 'Global Setting' screen. You cannot update time entry with this " & Session("gs_Employee_CusLabels_0") & " ID.", "", False, "", Me.Page.Title)
                    End If
                    Exit Sub
                End If
            Else
                If Session("gs_UserID") <> Me.txtEmpProj2.Text.Trim Then
                    If Me.ViewState("DCAA_Compliant") = True Then
                        Alert.Show("DCAA Compliant setting is enabled in 'Global Setting' screen. You cannot update time entry with this " & Session("gs_Employee_CusLabels_0") & " ID.", "", False, "", Me.Page.Title)
                    End If
                    Exit Sub
                End If
            End If
        End If

        ' The zero-hour-entry setting defaults to "0". When it is True, entries with 0 hours are
        ' saved as well.
        lb_DoWeHaveDescription = CType(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_ALLOW_ZEROHOUR_ENTRY", "0", False, "", False), Boolean)

        ' Or evaluates all three tests, and an empty value in any one aborts. Both
        ' employee/project boxes must hold text, whichever view is shown.
        If txtEmpProj.Text.Trim.Equals(String.Empty) = True Or txtEmpProj2.Text.Trim.Equals(String.Empty) = True Or txtActivity.Text.Trim.Equals(String.Empty) = True Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Please enter required fields.'); </script>")
            Exit Sub
        Else
            ' Both hour boxes must contain text. The numeric check below applies only to
            ' txtaHours.
            If txtaHours.Text.Trim.Length <= 0 Or txtTEHours.Text.Trim.Length <= 0 Then
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Hours field cannot be empty.'); </script>")
                Exit Sub
            End If
        End If

        If txtaHours.Text.Trim <> "" Then
            ' Non-numeric text is rejected before any update is attempted; the rest converts as
            ' before.
            If Not IsNumeric(txtaHours.Text.Trim) Then
                Alert.Show("Please enter a valid number in the hours field.", "", False, "", Me.Page.Title)
                Exit Sub
            End If
            ' Once IsNumeric has passed, the text converts implicitly to Double, so "7.5" becomes
            ' 7.5.
            ldbl_ahours = txtaHours.Text.Trim
        End If

        If lb_DoWeHaveDescription = True Then
            'Then it doesn't matter if Activity hour is zero, always save.
            If updateTimeEntry(lb_isSub, sender) = True Then
                ' The empty Then keeps Save enabled in add-new mode; otherwise Save is disabled
                ' after a successful update.
                If Session("RBAddNewModeTE") = True Then
                Else
                    lnkSave.Enabled = False
                End If
            End If
        Else
            ' With zero hours disallowed, text such as "0" or "0.00" converts to 0, disables Save
            ' and stops here.
            If ldbl_ahours = 0 Then
                lnkSave.Enabled = False
                Alert.Show("Zero Hour Time Entry is not allowed.", "", False, "", Me.Page.Title)
                Exit Sub
            End If

            If updateTimeEntry(lb_isSub, sender) = True Then
                If Session("RBAddNewModeTE") <> True Then
                    lnkSave.Enabled = False
                End If
            End If
        End If

        ' Reloads the current page, then re-checks the selected row's checkbox so the edited row
        ' stays marked.
        fp_Refresh(gridTE.CurrentPageIndex)
        If gridTE.DataSource IsNot Nothing AndAlso gridTE.Items.Count > 0 AndAlso gridTE.SelectedIndex <> -1 Then
            Dim lo_chkSelected As CheckBox = CType(gridTE.SelectedItem.Cells(0).FindControl("chkSelected"), CheckBox)
            lo_chkSelected.Checked = True
        End If

        ' The edit panel is hidden only for user clicks; the view mode and success message are set
        ' in both cases.
        If sender IsNot Nothing Then fp_HideEditPanel(False)
        Session.Item("TCViewMode") = "Edit"
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('" & "Data updated successfully" + "','MID'); </script>")
    End Sub

    ''' <summary>
    ''' Each print link passes a report path relative to Session("ReportsPath") to fp_PrintReport.
    ''' </summary>
    Protected Sub lnkPrintSV1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintSV1.Click
        fp_PrintReport("TimeExpense\Weekview Timecard.rpt")
    End Sub
    Protected Sub lnkPrintSV3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintSV3.Click
        fp_PrintReport("Employee\Employee Time Card(bi-weekly).rpt")
    End Sub
    Protected Sub lnkPrintSV4_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintSV4.Click
        fp_PrintReport("Employee\Employee Time Card(daily).rpt")
    End Sub
    Protected Sub lnkPrintSV5_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintSV5.Click
        fp_PrintReport("Employee\Employee Time Records with Start and Stop Time.rpt")
    End Sub
    Protected Sub lnkPrintSV6_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintSV6.Click
        fp_PrintReport("TimeExpense\Time Verification.rpt")
    End Sub
    Protected Sub lnkPrintSV7_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintSV7.Click
        fp_PrintReport("TimeExpense\Time Verification(with memo).rpt")
    End Sub
    Protected Sub lnkPrintSV8_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintSV8.Click
        fp_PrintReport("Project\project time records.rpt")
    End Sub
    Protected Sub lnkPrintSV9_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintSV9.Click
        fp_PrintReport("Project\Project Time Records(by emp-activity).rpt")
    End Sub
    Protected Sub lnkPrintSV10_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintSV10.Click
        fp_PrintReport("Project\Project Control Hours Comparison.rpt")
    End Sub
    ''' <summary>
    ''' An empty report name does nothing. The formula's first part filters by the invoice's
    ''' transaction or by the period's date range, and the second part by employee or project
    ''' depending on the view. Each first part leaves one parenthesis open, which the second part
    ''' closes. The formula is saved in Session and printed with no parameters.
    ''' </summary>
    Private Sub fp_PrintReport(Optional ByVal ls_report As String = "")
        Dim ls_SelFormula As String = ""
        Dim ls_StartDate As String
        Dim ls_EndDate As String
        Dim ls_Date As String
        Dim ls_xarDate As String
        Dim li_NoOfParam As Int16
        Dim lsa_ParamFields() As String
        Dim lsa_ParamValues() As String
        Dim ls_ReportName As String
        Dim ls_TransNo As String
        Dim lsSQL As String
        Dim lsValues As String

        ls_Date = txtPeriodIncludeDate.Text.Trim
        ls_StartDate = ""
        ls_EndDate = ""
        li_NoOfParam = 0
        lsa_ParamFields = Nothing
        lsa_ParamValues = Nothing
        ls_ReportName = ""
        ls_xarDate = ""
        lsValues = "{?PARAM"

        If ls_report = "" Then
            Exit Sub
        End If

        If Session("CalledFromInvoiceDetails") = True AndAlso Request.QueryString("InvoiceNo") <> "" Then
            ' Single quotes are doubled so both values sit inside SQL string literals.
            lsSQL = "SELECT TransactionID FROM TransactionTable WHERE TransactionInvNum='" + Replace(Request.QueryString("InvoiceNo"), "'", "''") + "' AND ProjectID='" + Replace(txtEmpProj.Text.Trim(), "'", "''") + "' AND PayID IS NULL;"
            ls_TransNo = gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))
            ' The looked-up transaction ID is wrapped in braces before it is compared with
            ' TimeEntry.TransactionID in the formula.
            ls_TransNo = "{" + ls_TransNo + "}"
            ls_SelFormula = "(({TimeEntry.TransactionID}='" & ls_TransNo & "') "
        Else
            ' ls_StartDate and ls_EndDate are read after this call to build the date range, so it
            ' must leave them holding parseable dates.
            GetDateFilter(cmbPeriod.SelectedItem.Text, ls_Date, True, ls_StartDate, ls_EndDate)

            ' Dates are split into parts, so a start date in year Y, month 3, day 1 becomes
            ' Date(Y, 3, 1).
            ls_SelFormula = "(({TimeEntry.TEDate} >= Date(" & CDate(ls_StartDate).Year & ", " & CDate(ls_StartDate).Month & ", " & CDate(ls_StartDate).Day & ")"
            ls_SelFormula = ls_SelFormula & " AND {TimeEntry.TEDate} <= Date(" & CDate(ls_EndDate).Year & ", " & CDate(ls_EndDate).Month & ", " & CDate(ls_EndDate).Day & "))"
        End If

        Dim ls_EmpProjLiteral As String = Replace(txtEmpProj.Text.Trim, "'", "''")
        ' Each pair of >= and <= tests on one value is an exact match. Views 0 and 2 filter by
        ' employee. View 1 filters by project only when giTERUDNUrTEs is True, and otherwise by
        ' project and the signed-in user.
        If (cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2) Then
            ls_SelFormula = ls_SelFormula & " AND ({TimeEntry.EmployeeID} >= '" & ls_EmpProjLiteral & "' AND {TimeEntry.EmployeeID} <= '" & ls_EmpProjLiteral & "'))"
        ElseIf Session("giTERUDNUrTEs") = True Then
            ls_SelFormula = ls_SelFormula & " AND ({TimeEntry.ProjectID} >= '" & ls_EmpProjLiteral & "' AND {TimeEntry.ProjectID} <= '" & ls_EmpProjLiteral & "'))"
        Else
            Dim ls_UserIDLiteral As String = Replace(CStr(Session("gs_UserID")), "'", "''")
            ls_SelFormula += " AND (({TimeEntry.ProjectID} >= '" & ls_EmpProjLiteral & "' AND {TimeEntry.ProjectID} <= '" & ls_EmpProjLiteral & "' ) AND ({TimeEntry.EmployeeID} >= '" & ls_UserIDLiteral & "' AND {TimeEntry.EmployeeID} <= '" & ls_UserIDLiteral & "')))"
        End If
        If ls_SelFormula <> "" Then
            Session("ls_SelFormula") = ls_SelFormula
        End If
        Try
            ls_ReportName = Session("ReportsPath") & "\" & ls_report
            gp_PrintReportNET("PV", ls_ReportName, ls_SelFormula, li_NoOfParam, lsa_ParamFields, lsa_ParamValues, "", True, "", False, Nothing, "", False, False, "", Nothing, "", "", "")
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally

        End Try
        ' This runs whether or not printing threw an exception.
        Session("gs_TC1FocusID") = "DoNotFocus"
    End Sub

    ''' <summary>
    ''' Runs on every render, after binding, so the footer span is applied to the final grid.
    ''' </summary>
    Private Sub gridTE_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridTE.PreRender
        gp_SpanDataGridFooter(gridTE)
    End Sub

    ''' <summary>
    ''' Loads the full TimeEntry rows of the checked grid items into fdt_PasteTC through
    ''' fda_CopyPaste. It adds a computed Linked column, which is 1 when any of QBLinkID, ptlinkid,
    ''' MYOBLinkID or SBAlinkID is non-null and 0 otherwise. Only element 0 of each five-element
    ''' array is used.
    ''' </summary>
    Private Sub fp_FillDatasetWithToBeCopiedRows()
        Dim lasSQL(4) As String
        Dim laWHERE(4) As String
        Dim laGROUPBY(4) As String
        Dim laORDERBY(4) As String
        Dim laFROM(4) As String
        Dim lsSQL As String

        lasSQL(0) = "SELECT TimeEntry.TEDate, TimeEntry.ProjectID, TimeEntry.EmployeeID, TimeEntry.ActivityID, TimeEntry.StartTime, " & _
                                  "TimeEntry.StopTime, TimeEntry.TEHours, TimeEntry.aHours, TimeEntry.TEDescription, TimeEntry.ProjectName, " & _
                                  "TimeEntry.TEBill, TimeEntry.TEMemoExists, TimeEntry.TEPosted, TimeEntry.isSub, TimeEntry.LastUpdated, " & _
                                  "TimeEntry.QBLinkID, TimeEntry.TEBillRate, TimeEntry.TEBillStatus, TimeEntry.TECompTime, TimeEntry.TECostRate, " & _
                                  "TimeEntry.TEFlag1, TimeEntry.TEFlag2, TimeEntry.TEFlag3, TimeEntry.TEID, TimeEntry.TEMemo, " & _
                                  "TimeEntry.TEOT, TimeEntry.TETax1, TimeEntry.TETax2, TimeEntry.TETax3, TimeEntry.TETaxFlag, " & _
                                  "TimeEntry.TEXtraWork, TimeEntry.TransactionID, TimeEntry.TransNumOld, TimeEntry.ApprovedBy, " & _
                                  "TimeEntry.ApprovalStatus, TimeEntry.WUD,TimeEntry.Classification,TimeEntry.IncomeAccountID,TimeEntry.ExpenseAccountID,TimeEntry.ClassID "
        lasSQL(0) &= ",ShowMemoOnInvoice,ShowMemoOnJournal,VendorBillID,Other1,Other2,Other3,Other4,Other5,Other6,CreatedOn,LineNumber "
        ' Jet SQL has no CASE expression, so SWITCH gives the same 1/0 result there.
        If UCase(Session("gs_DataProvider")) = "JET" Then
            lasSQL(0) &= ",SWITCH(Not (QBLinkID Is Null AND ptlinkid Is Null AND  MYOBLinkID Is Null AND SBAlinkID Is Null),1, (QBLinkID Is Null AND ptlinkid Is Null AND  MYOBLinkID Is Null AND SBAlinkID Is Null),0) AS Linked "
        Else
            lasSQL(0) &= ",Linked = CASE WHEN TimeEntry.QBLinkID IS NULL AND ptlinkid Is Null AND  MYOBLinkID Is Null AND SBAlinkID Is Null THEN 0 ELSE 1 END "
        End If
        lasSQL(0) &= ",HasLinkedFiles "

        laFROM(0) = " FROM TimeEntry"

        ' The IN list comes from ff_getSelectedTEID, so at least one grid row must be checked.
        laWHERE(0) = " WHERE TEID in ( " & ff_getSelectedTEID() & " )"
        laGROUPBY(0) = ""
        lsSQL = lasSQL(0) & laFROM(0) & laWHERE(0) & laGROUPBY(0)
        fda_CopyPaste = New OleDbDataAdapter(lsSQL, CType(Session("cnGlobal"), OleDbConnection))
        Dim custCB As OleDbCommandBuilder = New OleDbCommandBuilder(fda_CopyPaste)
        fda_CopyPaste.SelectCommand.CommandText = lsSQL

        fdt_PasteTC = New DataTable
        fda_CopyPaste.Fill(fdt_PasteTC)
    End Sub
    ''' <summary>
    ''' Reads the TEID from cell 2 of each checked row and builds a comma-separated IN list. Jet
    ''' gets GUID literals ({guid {id}}), and other providers get quoted strings ('{id}'). Example:
    ''' checked rows A and B on SQL give '{A}','{B}'.
    ''' </summary>
    Protected Function ff_getSelectedTEID()
        Dim i As Integer
        Dim lo_chkSelected As CheckBox
        Dim ls_SelectedID As String

        With gridTE
            For i = 0 To .Items.Count - 1
                lo_chkSelected = CType(.Items(i).FindControl("chkSelected"), CheckBox)
                If Not lo_chkSelected Is Nothing Then
                    If lo_chkSelected.Checked = True Then
                        If UCase(Session("gs_DataProvider")) = "JET" Then
                            ls_SelectedID = ls_SelectedID & "{guid {" & .Items(i).Cells(2).Text & "}},"
                        Else
                            'SQL 
                            ls_SelectedID = ls_SelectedID & "'{" & .Items(i).Cells(2).Text & "}',"
                        End If
                    End If
                End If
            Next
        End With
        ' Drops the trailing comma left by the loop.
        ls_SelectedID = ls_SelectedID.Substring(0, ls_SelectedID.LastIndexOf(","))
        Return ls_SelectedID
    End Function

    ''' <summary>
    ''' A two-state link. In Copy state it highlights the checked rows, checks and selects row 0
    ''' when none are checked, and switches to Paste. In Paste state it pastes with fbCopyAsIs set
    ''' to True and switches back to Copy. An empty or hidden grid, or no add-new permission, only
    ''' sets the tooltip.
    ''' </summary>
    Protected Sub LnkPaste_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LnkPaste.Click
        Try
            If gridTE.Items.Count = 0 Or gridTE.Visible = False Or Session("giTEAllowAddNew") = False Then
                LnkPaste.ToolTip = "Either you have not selected any record or your security settings restrict you from copying record(s)"
                Exit Sub
            End If
            ' Paste Special is enabled on every pass past the guard. The Paste branch disables it
            ' again, so it stays enabled only while the link reads Paste.
            LnkPasteSpecial.Enabled = True

            If LnkPaste.Text = "Paste" Then
                fbCopyAsIs = True
                fp_PasteTEntries(Nothing)
                LnkPasteSpecial.Enabled = False
                LnkPaste.Text = "Copy"
                Me.ViewState("CopyEntriesClicked") = "False"
            Else
                Dim li_selRow As Integer = -1
                Dim lb_selFirst As Boolean = True

                For li_selRow = 0 To gridTE.Items.Count - 1
                    If CType(gridTE.Items(li_selRow).FindControl("chkSelected"), CheckBox).Checked Then
                        gridTE.Items(li_selRow).CssClass = "BQGridNewSelectedRow"
                        lb_selFirst = False
                    Else
                        gridTE.Items(li_selRow).CssClass = ""
                    End If
                Next
                ' No row was checked, so row 0 is checked and selected so that Paste has at least
                ' one row.
                If lb_selFirst Then
                    gridTE.SelectedIndex = 0
                    CType(gridTE.Items(0).FindControl("chkSelected"), CheckBox).Checked = True
                    gridTE.Items(0).CssClass = "BQGridNewSelectedRow"
                End If

                LnkPaste.Text = "Paste"
                LnkPaste.ToolTip = "Paste the copied entries"
                Me.ViewState("CopyEntriesClicked") = "True"
            End If
        Catch ex As Exception
            ' The exception is swallowed: only the flag is reset, and the link text and row styles
            ' stay as they were.
            Me.ViewState("CopyEntriesClicked") = "False"
        End Try
    End Sub

End Class
