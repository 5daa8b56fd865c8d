' Imports vendor bill items from received purchase orders, fills item defaults when an activity or
' expense is chosen, and hands bills or selected item rows to the submit page. For the import, the
' IDs of checked grid rows are joined into a comma list in the form the data provider needs and
' passed to a fill routine, and then the add button handler is reused. Billable status is worked
' out in layers: a project-level control row, or else the item's own flag, and after that an
' optional employee-level control row for the current user. Submission passes its state to the
' submit form through Session values and the query string before redirecting. Every value placed
' in a SQL literal goes through fp_SqlText.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Resources
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.HttpServerUtility
Imports System.Web.UI.DataVisualization.Charting

Partial Public Class frmVendorBills
    Inherits BasePage


#Region " Internal Procedures "

    Private Sub fp_CreateVBForReceivedItems()
        'FP::WS-87 create vendor bills from the unbilled LaborExpense for received items
        'APP-301-Item added such that pop up will be shown 
        'when user do not have import rights or edit rights for approved VB but try to import or update VB
        If Session("giVB_AllowImport") = False Or (Session("giVB_AllowEditApproved") = False And Session("ApprovalStatusVB") = "2") Then
            ' The alert is registered and the routine returns before any panel changes. Nothing is
            ' imported when import rights are missing, or when the bill's approval status is "2"
            ' and editing approved bills is not allowed.
            Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('Vendor Bill','You do not have permission to Import or Update an Approved Vendor Bill, Please contact your System Administrator.'); </script>")
            Exit Sub
        End If
        Dim lin_StartIndex As Integer = 0

        ' Enables the edit panels and shows the item details panel in place of the PO panels, so
        ' the rows added by the fill routines appear there.
        Panel1.Enabled = True
        pnlVBItemDetails.Enabled = True
        pnlBottom.Enabled = True
        Panel3.Visible = False
        pnlPODetails.Visible = False
        pnlVBItemDetails.Visible = True

        ' Set whenever a grid row is checked. It is passed to the item-level fill routine and
        ' later decides whether the vendor change handler runs before the add step.
        Dim lblnFirstStep As Boolean = False
        Dim lstrUnReceivedPOIDs As String = ""

        ' The hidden field holds the client confirm answer as the text "True" or "False". Any
        ' other value collects no IDs, so only the closing and hiding steps at the end run.
        If HiddenFieldUnReceivedPOs.Value = "True" Then 'When user says Yes in the Confirm PopUp
            If Not chkShowItemLevelDetails.Checked Then 'For PO Level
                For each_row As Integer = lin_StartIndex To gridPORecv.Items.Count - 1
                    If CType(gridPORecv.Items(each_row).Cells(0).FindControl("chkSel"), CheckBox).Checked Then
                        If UCase(Session("gs_DataProvider")) = "SQL" Then
                            ' Cell 3 text is used as the PO ID. The SQL provider wraps it as
                            ' '{id}' and other providers as {id} without quotes, each followed by
                            ' a comma. For example, rows A and B under SQL build '{A}','{B}', and
                            ' the trailing comma is removed below.
                            lstrUnReceivedPOIDs = lstrUnReceivedPOIDs + "'{" + gridPORecv.Items(each_row).Cells(3).Text + "}',"
                        Else
                            lstrUnReceivedPOIDs = lstrUnReceivedPOIDs + "{" + gridPORecv.Items(each_row).Cells(3).Text + "},"
                        End If
                        lblnFirstStep = True
                    End If
                Next each_row
                ' Both tests are true once any row has been appended, because each entry ends in a
                ' comma. Removing the last character strips that comma before the list reaches the
                ' fill routine.
                If (lstrUnReceivedPOIDs.Trim() <> "") Or (lstrUnReceivedPOIDs.Length <> 0) Then
                    lstrUnReceivedPOIDs = lstrUnReceivedPOIDs.Remove(lstrUnReceivedPOIDs.Length - 1, 1)
                    fp_fillItemReceivedWithoutBill(lstrUnReceivedPOIDs)
                End If
            Else 'For PO Item level details
                ' Same collection over the item-level grid. Here the list and the flag go to the
                ' detail fill routine instead of the PO-level one.
                For each_row As Integer = lin_StartIndex To gridPORecvItemDetails.Items.Count - 1
                    If CType(gridPORecvItemDetails.Items(each_row).Cells(0).FindControl("chkSel"), CheckBox).Checked Then
                        If UCase(Session("gs_DataProvider")) = "SQL" Then
                            lstrUnReceivedPOIDs = lstrUnReceivedPOIDs + "'{" + gridPORecvItemDetails.Items(each_row).Cells(3).Text + "}',"
                        Else
                            lstrUnReceivedPOIDs = lstrUnReceivedPOIDs + "{" + gridPORecvItemDetails.Items(each_row).Cells(3).Text + "},"
                        End If
                        lblnFirstStep = True
                    End If
                Next each_row
                If (lstrUnReceivedPOIDs.Trim() <> "") Or (lstrUnReceivedPOIDs.Length <> 0) Then
                    lstrUnReceivedPOIDs = lstrUnReceivedPOIDs.Remove(lstrUnReceivedPOIDs.Length - 1, 1)
                    fp_fillDetailsItemReceivedWithoutBill(lstrUnReceivedPOIDs, lblnFirstStep)
                End If
            End If

        ElseIf HiddenFieldUnReceivedPOs.Value = "False" Then 'When user says No in the Confirm PopUp
            ' Sets hdnCancel to record the No answer. No IDs are collected, so the add step below
            ' is skipped.
            hdnCancel.Value = 1
        End If

        ' Runs only when IDs were collected. The vendor handler runs first only if the flag is
        ' still False. btnAdd_Click is called with Nothing arguments to reuse its add logic on the
        ' filled rows.
        If (lstrUnReceivedPOIDs.Trim() <> "") Or (lstrUnReceivedPOIDs.Length <> 0) Then
            If Not lblnFirstStep Then txtVendorID_TextChanged(Nothing, Nothing)
            btnAdd_Click(Nothing, Nothing)
        End If

        ' blnIsClosed is class-level state. When it is set, the close-message handler runs before
        ' the edit panel is hidden.
        If blnIsClosed = True Then
            BtnCancelPnlMsgOnbilled_Click(Nothing, Nothing)
        End If
        HideControls("Hide Edit Panel")
    End Sub

    'Doubles single quotes so a value can stand inside a quoted SQL literal.
    Private Function fp_SqlText(ByVal pValue As Object) As String
        ' Convert.ToString turns Nothing into an empty string, so a missing session value gives ''
        ' rather than an error. A value such as O'Neil becomes O''Neil.
        Return Convert.ToString(pValue).Replace("'", "''")
    End Function

    'THis Function check the Activity is Service of Expense or only service. If Expense parent is expense for Expense ID Or Parent is expense for Activity.
    Private Function fp_ExpenseOrService(ByVal sID As String) As Integer
        ' Returns 0 when the ID matches an Expense row, 1 when it matches only an Activity row,
        ' and -1 when it matches neither. Expense is checked first, so an ID present in both
        ' tables counts as an expense.
        Try
            Dim strSQL As String = ""
            Dim lintCount As Integer
            Dim linReturn As Integer = -1
            'If parent Expense Id exist in Expense table it means that is expense id i.e. return 0
            ' If parent ID exist in Activity table it means that is service i.e. return 1
            strSQL = "SELECT COUNT(expID) FROM Expense WHERE ExpID='" & fp_SqlText(sID) & "'"
            lintCount = gf_ExecuteQueryScalar(strSQL, Session("CnGlobal"), "Double")
            If lintCount > 0 Then 'It is Expense Id
                linReturn = 0
                Return linReturn
            End If
            strSQL = "SELECT COUNT(ActivityID) FROM Activity WHERE ActivityID='" & fp_SqlText(sID) & "'"
            lintCount = gf_ExecuteQueryScalar(strSQL, Session("CnGlobal"), "Double")
            If lintCount > 0 Then
                linReturn = 1
                Return linReturn
            End If
            Return linReturn
        Catch ex As Exception
            ' The exception is logged, not rethrown, so a failed query returns the same -1 as an
            ' ID that was not found.
            gp_LogExceptionHandler(ex, False, "")
            Return -1
        End Try
    End Function
    'Returns the Billable Status of the Expense, Service, EmployeeExpense, Employee Service.
    Private Function fp_getBillableStatus2(ByVal pID As String, ByVal tbl As String, ByVal sProjectID As String) As String
        ' Returns the text "-1" for billable or "0" for not billable. Only tbl values "ACTIVITY"
        ' and "EXPENSE" (any case) build a query, using control type 2 for activities and 3 for
        ' expenses. The project's control rows take precedence over the item's own flag, and an
        ' employee control row can replace both.
        Try
            Dim sSQLstr As String = ""
            Dim sBillStatus As String
            Dim bProjectControl As Boolean
            Dim bEmployeeControl As Boolean
            ' A "|." marker and everything after it is cut off, so "ACT1|.text" becomes "ACT1".
            ' The test is > 0, so a marker at position 0 leaves the ID unchanged.
            If pID.IndexOf("|.") > 0 Then
                pID = pID.Substring(0, pID.IndexOf("|.")).Trim
            End If
            Select Case tbl.ToUpper
                Case "ACTIVITY"
                    Dim sControlCntSQL As String = "SELECT Count(ProjectID) FROM ProjectControl "
                    Dim lstrCntResult As String
                    sControlCntSQL = sControlCntSQL & "WHERE ProjectID = '" & fp_SqlText(sProjectID) & "'" & " AND "
                    sControlCntSQL &= "ControlType = 2;"
                    lstrCntResult = gf_ExecuteQueryScalar(sControlCntSQL, Session("CnGlobal"))
                    ' A nonzero count of control rows of this type for the project means
                    ' billability is read from ProjectControl joined to the item, not from the
                    ' item itself.
                    If lstrCntResult <> "" And lstrCntResult <> "0" Then
                        bProjectControl = True
                        sSQLstr = "SELECT ProjectControl.Billable FROM Activity INNER JOIN "
                        sSQLstr = sSQLstr & " ProjectControl ON Activity.ActivityID = ProjectControl.ControlID "
                        sSQLstr &= " WHERE (ProjectControl.ControlType=2 AND projectControl.ProjectID='" & fp_SqlText(sProjectID) & "' AND Activity.ActivityID='" & fp_SqlText(pID) & "');"
                    Else
                        sSQLstr = "SELECT ActivityBillable FROM Activity WHERE ActivityID='" & fp_SqlText(pID) & "'"
                    End If

                Case "EXPENSE"
                    Dim sControlCntSQL As String = "SELECT Count(ProjectID) FROM ProjectControl "
                    Dim lstrCntResult As String
                    sControlCntSQL = sControlCntSQL & "WHERE ProjectID = '" & fp_SqlText(sProjectID) & "'" & " AND "
                    sControlCntSQL &= "ControlType = 3;"
                    lstrCntResult = gf_ExecuteQueryScalar(sControlCntSQL, Session("CnGlobal"))
                    If lstrCntResult <> "" And lstrCntResult <> "0" Then
                        bProjectControl = True
                        sSQLstr = "SELECT ProjectControl.Billable FROM EXPENSE INNER JOIN "
                        sSQLstr = sSQLstr & " ProjectControl ON EXPENSE.ExpID = ProjectControl.ControlID "
                        sSQLstr &= " WHERE (ProjectControl.ControlType=3 AND ProjectControl.ProjectID='" & fp_SqlText(sProjectID) & "' AND EXPENSE.ExpID ='" & fp_SqlText(pID) & "');"
                    Else
                        sSQLstr = "SELECT ExpBillable FROM expense WHERE ExpID='" & fp_SqlText(pID) & "'"
                    End If

            End Select
            If bProjectControl = True Then
                ' When the project has control rows but none for this item, the join returns empty
                ' and the query switches back to the item's own billable column.
                If gf_ExecuteQueryScalar(sSQLstr, Session("CnGlobal")) = "" Then
                    If tbl.ToUpper = "ACTIVITY" Then
                        sSQLstr = "SELECT ActivityBillable FROM Activity WHERE ActivityID='" & fp_SqlText(pID) & "'"
                    ElseIf tbl.ToUpper = "EXPENSE" Then
                        sSQLstr = "SELECT ExpBillable FROM Expense WHERE ExpID='" & fp_SqlText(pID) & "'"
                    End If
                End If
            End If
            sBillStatus = gf_ExecuteQueryScalar(sSQLstr, Session("CnGlobal"))
            ' An empty result counts as not billable. Any value other than "0", such as "1", is
            ' normalised to "-1", so callers see only "-1" or "0".
            If sBillStatus = "" Then
                sBillStatus = 0
            End If
            If sBillStatus <> "0" Then 'means billable
                sBillStatus = -1
            End If
            Dim sGetResults As String = ""

            ' The employee override applies only when skipping employee control is off, security
            ' is on, and the user ID is not SUPERVISOR in any letter case.
            If Session("giVB_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And (Session("gs_UserID").ToUpper <> "SUPERVISOR") Then
                Select Case tbl.ToUpper
                    Case "ACTIVITY"
                        sGetResults = gf_GetProjectCtrlItems(2, txtProj.Text.Trim, CType(Session("cnGlobal"), OleDbConnection))
                        ' The employee check runs when project control on employee control is not
                        ' allowed, or when the project in txtProj (not the sProjectID argument)
                        ' has no control items of this type.
                        If Session("giVB_AllowPConEC") = False Or sGetResults = "" Then
                            Dim sControlCntSQL As String = "SELECT Count(EmployeeID) FROM EmployeeControl "
                            Dim lstrCntResult As String
                            sControlCntSQL += "WHERE EmployeeID = '" & fp_SqlText(Session("gs_UserID")) & "'" & " AND "
                            sControlCntSQL &= "ControlType = 2;"
                            lstrCntResult = ""
                            lstrCntResult = gf_ExecuteQueryScalar(sControlCntSQL, Session("CnGlobal"))
                            If lstrCntResult <> "" And lstrCntResult <> "0" Then
                                bEmployeeControl = True
                                sSQLstr = "SELECT EmployeeControl.Billable FROM Activity INNER JOIN "
                                sSQLstr = sSQLstr & " EmployeeControl ON Activity.ActivityID = EmployeeControl.ControlID "
                                sSQLstr += " WHERE (EmployeeControl.ControlType=2 AND EmployeeControl.EmployeeID='" & fp_SqlText(Session("gs_UserID")) & "' AND Activity.ActivityID='" & fp_SqlText(pID) & "');"
                            End If
                        End If
                    Case "EXPENSE"
                        sGetResults = gf_GetProjectCtrlItems(3, txtProj.Text.Trim, CType(Session("cnGlobal"), OleDbConnection))
                        If Session("giVB_AllowPConEC") = False Or sGetResults = "" Then
                            Dim sControlCntSQL As String = "SELECT Count(EmployeeID) FROM EmployeeControl "
                            Dim lstrCntResult As String
                            sControlCntSQL += "WHERE EmployeeID = '" & fp_SqlText(Session("gs_UserID")) & "'" & " AND "
                            sControlCntSQL &= "ControlType = 3;"
                            lstrCntResult = ""
                            lstrCntResult = gf_ExecuteQueryScalar(sControlCntSQL, Session("CnGlobal"))
                            If lstrCntResult <> "" And lstrCntResult <> "0" Then
                                bEmployeeControl = True
                                sSQLstr = "SELECT EmployeeControl.Billable FROM EXPENSE INNER JOIN "
                                sSQLstr = sSQLstr & " EmployeeControl ON EXPENSE.ExpID = EmployeeControl.ControlID "
                                sSQLstr += " WHERE (EmployeeControl.ControlType=3 AND EmployeeControl.EmployeeID='" & fp_SqlText(Session("gs_UserID")) & "' AND EXPENSE.ExpID ='" & fp_SqlText(pID) & "');"
                            End If
                        End If
                End Select

                ' Only a nonempty employee result replaces the earlier status. An employee with
                ' control rows but none for this item keeps the project or item value. The query
                ' runs once to test and again to read.
                If bEmployeeControl = True Then
                    If gf_ExecuteQueryScalar(sSQLstr, Session("CnGlobal")) <> "" Then
                        sBillStatus = gf_ExecuteQueryScalar(sSQLstr, Session("CnGlobal"))
                        If sBillStatus <> "0" Then 'means billable
                            sBillStatus = -1
                        End If
                        fp_getBillableStatus2 = sBillStatus
                        Exit Function
                    End If
                End If
            End If
            fp_getBillableStatus2 = sBillStatus
        Catch ex As Exception
            ' After a logged exception the function returns without assigning a result, so it
            ' yields Nothing.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Function


    Protected Sub txtActivity_TextChanged(sender As Object, e As EventArgs) Handles txtActivity.TextChanged
        hdnInnerTabSel.Value = "ItemsEdit"
        ' Clears the previous item's details before the defaults for the new activity or expense
        ' are filled in.
        fp_ClearPreviousItemDetails()

        If txtProj.Text.Trim <> "" And txtActivity.Text.Trim <> "" Then
            'UAT-786 When selecting activities and expenses in the vendor bills, if the Entry Tax field has no value in the database
            ' the field should be left or set to blank (currently sets to $0.00).
            If Me.chkdServiceOrExp.Checked Then
                ' Services keep purchase tax read-only. Expenses make it editable and load the
                ' expense's default rate below.
                Me.txtPurchaseTax.ReadOnly = True
                'must allow chargebility to be shown as the Services inherits the chargeability of the Project
                Me.chkXtra.Enabled = True
            ElseIf Not Me.chkdServiceOrExp.Checked Then
                'must allow chargebility to be shown as the Expense inherits the chargeability of the Project for the Service that it tied to or it is independent if not tied to Service
                Me.txtPurchaseTax.ReadOnly = False
                Me.chkXtra.Enabled = True
                Dim sGetExpTaxAmount As String
                Dim sSQL As String = "SELECT ExpPartofContract FROM PROJECT WHERE PROJECTID='" & fp_SqlText(txtProj.Text) & "'"

                ' A project whose ExpPartofContract is "-1" forces chkXtra off. Otherwise chkXtra
                ' follows the expense's billable status, where a "-1" result compares equal to
                ' True and "0" to False.
                If gf_ExecuteQueryScalar(sSQL, Session("CnGlobal")) = "-1" Then
                    Me.chkXtra.Checked = False
                Else
                    If fp_getBillableStatus2(txtActivity.Text, "Expense", txtProj.Text) = True Then
                        Me.chkXtra.Checked = True
                    Else
                        Me.chkXtra.Checked = False
                    End If
                End If
                'UAT-786: To get is default tax rate depend of ACT or Con
                sSQL = "SELECT PurchaseTaxRate FROM Expense WHERE ExpID='" & fp_SqlText(txtActivity.Text.Trim) & "'"
                sGetExpTaxAmount = gf_ExecuteQueryScalar(sSQL, Session("CnGlobal"))
                ' An empty PurchaseTaxRate leaves the tax box as it was instead of writing zero. A
                ' stored value such as "7.5" is shown through CDbl as 7.5.
                If sGetExpTaxAmount <> String.Empty Then
                    Me.txtPurchaseTax.Text = CDbl(sGetExpTaxAmount)
                End If
            End If
        End If

        If txtProj.Text.Trim <> "" And txtActivity.Text.Trim <> "" Then
            ' Rate handling and the focus move happen only once both the project and the activity
            ' are filled.
            fp_HandleSFS_EFSRates()
            TxtDescription.Focus()
        End If

        If txtActivity.Text.Trim <> "" Then
            If chkdServiceOrExp.Checked Then 'service Check
                ' The "-1" or "0" text converts to True or False for the checkbox. The service
                ' checkbox chooses whether the ID is looked up as an activity or an expense.
                chkBillable.Checked = fp_getBillableStatus2(txtActivity.Text, "Activity", txtProj.Text)
            Else
                chkBillable.Checked = fp_getBillableStatus2(txtActivity.Text, "Expense", txtProj.Text) ' ExpensepBillable
            End If
        End If

        Dim strGetMemo As String = ""
        If chkdServiceOrExp.Checked Then 'service Check
            ' The memo comes from the table matching the service checkbox and is converted by
            ' CRTF2Text. Appending "" makes a Nothing result compare as empty, so a missing memo
            ' leaves the current text.
            strGetMemo = gf_ExecuteQueryScalar("select AC_Memo from Activity where ActivityID='" & fp_SqlText(txtActivity.Text) & "'", Session("CnGlobal"))
            If strGetMemo & "" <> "" Then
                txtNewMemo.Text = CRTF2Text(strGetMemo)
            End If
        Else
            strGetMemo = gf_ExecuteQueryScalar("select Exp_Memo from Expense where ExpID='" & fp_SqlText(txtActivity.Text) & "'", Session("CnGlobal"))
            If strGetMemo & "" <> "" Then
                txtNewMemo.Text = CRTF2Text(strGetMemo)
            End If
        End If

        ' Runs only when the class is not taken from the project. The UNION reads the class from
        ' either Activity or Expense for the ID. An inactive class is shown in a text box that is
        ' unlocked only while its name is written. An active class is selected in the dropdown. No
        ' class resets the dropdown to its first entry, and a class ID that is not found changes
        ' nothing.
        If ViewState("ClassFromProject") = False Then
            Dim strSQL As String = "SELECT ClassID FROM ACTIVITY Where ActivityID='" & fp_SqlText(txtActivity.Text) & "'"
            Dim lstrGetClass As String
            strSQL &= " UNION SELECT ClassID FROM EXPENSE WHERE ExpID='" & fp_SqlText(txtActivity.Text) & "';"
            lstrGetClass = gf_ExecuteQueryScalar(strSQL, Session("CnGlobal"))
            If lstrGetClass <> "" Then
                If gf_IsClassFound(lstrGetClass) = True Then
                    If gf_IsClassInActive(lstrGetClass) Then
                        txtInactiveClass.Visible = True
                        txtInactiveClass.ReadOnly = False
                        txtInactiveClass.Text = gf_GetClassName(lstrGetClass)
                        txtInactiveClass.ReadOnly = True
                    Else
                        gf_HandleMissingComboItem(ddClassList, lstrGetClass, False, True)
                        txtInactiveClass.Visible = False
                        txtInactiveClass.ReadOnly = True
                    End If
                End If
            Else
                ddClassList.SelectedIndex = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the approval status, approver, ID and submitter of the bill held in ViewState into the
    ''' ByRef arguments. It returns True only when the row exists; otherwise the arguments keep
    ''' their incoming values. The reader is closed again in Finally so it is released on errors
    ''' too.
    ''' </summary>
    Private Function fp_GetPOStatus(ByRef pVBApprovalStaus As String, ByRef pVBApprovedBy As String, ByRef pVBGuidID As String, ByRef pVBSubmittedBy As String) As Boolean
        Dim dtrGetStatus As System.Data.IDataReader = Nothing
        Dim sSQL As String = "SELECT ApprovalStatus,ApprovedBy,VendorBillID,SubmittedBy FROM VendorBill WHERE VendorBillID='" & gf_IsGuidMalformed(ViewState("VendorBillGuidID")) & "'"


        Try
            dtrGetStatus = gf_ExecuteReader(sSQL, Session("cnGlobal"))
            fp_GetPOStatus = False
            If dtrGetStatus.Read = True Then
                pVBApprovalStaus = dtrGetStatus("ApprovalStatus") & ""
                pVBApprovedBy = dtrGetStatus("ApprovedBy") & ""
                pVBGuidID = dtrGetStatus("VendorBillID").ToString()
                pVBSubmittedBy = dtrGetStatus("SubmittedBy") & ""
                fp_GetPOStatus = True
            End If
            gp_CloseReader(dtrGetStatus)
        Catch ex As Exception
            fp_GetPOStatus = False
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(dtrGetStatus)
        End Try

    End Function

    Protected Sub lnkSubmit_Click(sender As Object, e As EventArgs) Handles lnkSubmit.Click

        Dim sPurchaseApprovalStatus As String = ""
        Dim sVBApprovedBy As String = ""
        Dim sVBGuidID As String = ""
        Dim sVBSubmitedBy As String = ""
        Dim lVBprojectID As String = ""

        ' The project ID comes from the first bill item row, with the column found by header name.
        ' It stays empty when the grid has no rows.
        If gridVendorBillsItems.Items.Count > 0 Then lVBprojectID = gridVendorBillsItems.Items.Item(0).Cells(mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "ProjectID")).Text.Trim


        ' Stored before the status lookup. The redirect happens only when the bill row is found;
        ' otherwise the click leaves the page as it is.
        Session.Item("VendorBillGuidIDOnSubmit") = ViewState("VendorBillGuidID")
        If fp_GetPOStatus(sPurchaseApprovalStatus, sVBApprovedBy, sVBGuidID, sVBSubmitedBy) = True Then
            If txtVendorID.Text.Trim <> "" Then
                ' The user's SubmitTo value is looked up only when a vendor ID is entered.
                Session.Item("SubmitTowhome") = gf_ExecuteQueryScalar("SELECT SubmitTo FROM Employee WHERE EmployeeID = '" & fp_SqlText(Session("gs_UserID")) & "';", Session("cnGlobal"))
            End If
            Session("CurrentVbID") = txtBillNo.Text
            Session("FROM_PO") = False
            Session("FROM_VB") = True
            Session.Item("ShowtheSubmitedOneVB") = txtBillNo.Text
            ' Approver, submitter, vendor and project are escaped with Uri.EscapeDataString, while
            ' the GUID and approval status are appended as read. Response.Redirect ends the
            ' response here.
            Response.Redirect("../TimeExpense/SubmitForm.aspx?pVB_GuidID=" & sVBGuidID & "&pVB_ApprovalStatus=" & sPurchaseApprovalStatus & "&pVB_ApprovedBy=" & System.Uri.EscapeDataString(sVBApprovedBy.ToString) & "&pVB_SubmittedBy=" & System.Uri.EscapeDataString(sVBSubmitedBy.ToString) & "&pVB_VendorID=" & System.Uri.EscapeDataString(txtVendorID.Text.Trim) & "&pVB_ProjectID=" & System.Uri.EscapeDataString(lVBprojectID) & "&pCalledFrmVB=VB")
        End If
    End Sub

    ''' <summary>
    ''' Splits the checked bill item rows by their chkService box into time IDs and expense IDs. It
    ''' stores both arrays and a filter flag in Session and redirects to the submit form.
    ''' </summary>
    Private Sub fp_SubmitAll()
        'MaintainScrollPositionOnPostBack = True changed to False to resolve the bug in UAT-780 for automatic scroll up.
        MaintainScrollPositionOnPostBack = False
        If gridVendorBillsItems.Items.Count = 0 Then
            Exit Sub
        End If

        ' Cleared first, so an early exit for no selection leaves no IDs from an earlier call in
        ' Session.
        Session("SubmitTEIDs") = Nothing
        Session("SubmitFilterOn") = Nothing
        Session("SubmitELIDs") = Nothing

        Dim chkSel As CheckBox
        Dim linServINExpayRecCnt As Integer = 0
        Dim linExpayRecCnt As Integer = 0
        Dim dgiItem As DataGridItem
        Dim lstrExpID() As String
        ' Both arrays are sized to the row count as an upper bound, since every row could be
        ' checked.
        Dim lstrTimeID(gridVendorBillsItems.Items.Count - 1) As String
        ReDim lstrExpID(gridVendorBillsItems.Items.Count - 1)
        For Each dgiItem In Me.gridVendorBillsItems.Items
            ' The selection checkbox is taken from Controls(1) of cell 1, and the record ID from
            ' the text of cell 11.
            chkSel = CType(dgiItem.Cells(1).Controls(1), CheckBox)
            If chkSel.Checked Then
                If CType(dgiItem.FindControl("chkService"), CheckBox).Checked Then
                    lstrTimeID(linServINExpayRecCnt) = CType(dgiItem.Cells(11).Text, String)
                    linServINExpayRecCnt += 1
                Else
                    lstrExpID(linExpayRecCnt) = CType(dgiItem.Cells(11).Text, String)
                    linExpayRecCnt += 1
                End If
            End If
        Next

        'resize for exact number
        ReDim Preserve lstrTimeID(linServINExpayRecCnt - 1)
        ' Trimming to count - 1 leaves the exact size. A count of zero gives bound -1, which is a
        ' zero-length array, so the check below can detect no selection. For example, 5 rows with
        ' 2 checked services and 1 checked expense give lengths 2 and 1.
        ReDim Preserve lstrExpID(linExpayRecCnt - 1)

        If lstrTimeID.Length < 1 And lstrExpID.Length < 1 Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('Vendor Bill','None of the time or expense records have been selected.'); </script>")
            Exit Sub
        End If

        Session.Add("SubmitTEIDs", lstrTimeID)
        Session.Add("SubmitELIDs", lstrExpID)
        Session.Add("SubmitFilterOn", True)

        'UAT-2778
        'MaintainScrollPositionOnPostBack = True changed to False to resolve the bug in UAT-780 for automatic scroll up.
        MaintainScrollPositionOnPostBack = False

        ' The submit form is opened with PSubmit=FrmVendorBill after the ID arrays are in Session.
        ' Response.Redirect ends the response.
        Response.Redirect("..\TimeExpense\SubmitForm.aspx?PSubmit=" & "FrmVendorBill")

    End Sub

#End Region

End Class
