' Handles the unbilled time and expense side of the vendor bill page, along with the item-entry
' panel and the filter and attachment buttons. Selected unbilled rows are linked to the current
' bill by setting VendorBillID on ExpenseLog or TimeEntry. A project change resets the activity,
' refills the items, and sets the extra and billable flags, the rates and the class. Security
' helpers turn a pipe-delimited settings string into Session permission flags. Shared state sits
' in Session (connection, data provider, user) and ViewState (bill GUID, class-from-project flag).
Imports System.Web.mail
Imports System.Web.UI
Imports System.Math
Imports System.Web.UI.WebControls
Imports WebSuite.Tables
Imports System.Data
Imports System.Data.OleDb
Imports BQTimeLock2017Netx64
Imports System.IO.File
Imports System.Web.HttpServerUtility
Imports Jayrock.Json
Imports BQ_Accounting_2017

Partial Public Class frmVendorBills
    Inherits BasePage

    ''' <summary>
    ''' Links each row of dt (its gID) to the bill whose number is in txtBillNo. For each row, the
    ''' bill's VendorBillID is read again by BillNumber and wrapped in braces. Rows whose item type
    ''' is neither 0 nor 1 are left untouched.
    ''' </summary>
    Private Sub fp_SaveAndAppendToGridUnbilledTEndEX(ByRef dt As DataTable)
        Dim i_ExpenseOrService As Integer
        Dim RowCount As Integer
        Dim s_UpdateItemID As String = "", s_SqlStmt As String = ""
        For RowCount = 0 To dt.Rows.Count - 1
            ' Type 0 sends the row to ExpenseLog and type 1 sends it to TimeEntry, so the item ID
            ' decides which table's key gID is matched against.
            i_ExpenseOrService = fp_ExpenseOrService(dt.Rows(RowCount)("ItemID").ToString)
            If i_ExpenseOrService = 0 Then
                ' The two branches differ only in quoting. JET compares the key to a quoted
                ' '{guid}' string, while other providers get an unquoted {guid} literal.
                Select Case UCase(Session("gs_DataProvider"))
                    Case "JET"
                        s_SqlStmt = "UPDATE ExpenseLog SET "
                        s_SqlStmt = s_SqlStmt & "VendorBillID = '{" & gf_ExecuteQueryScalar("SELECT VendorBillID FROM VendorBill WHERE BillNumber='" & Strings.Replace(txtBillNo.Text, "'", "''") & "';", Session("cnGlobal")) & "}' "
                        s_SqlStmt = s_SqlStmt & " WHERE ELID ='{" & dt.Rows(RowCount)("gID").ToString & "}';"
                    Case Else
                        s_SqlStmt = "UPDATE ExpenseLog SET "
                        s_SqlStmt = s_SqlStmt & "VendorBillID = '{" & gf_ExecuteQueryScalar("SELECT VendorBillID FROM VendorBill WHERE BillNumber='" & Strings.Replace(txtBillNo.Text, "'", "''") & "';", Session("cnGlobal")) & "}' "
                        s_SqlStmt = s_SqlStmt & " WHERE ELID ={" & dt.Rows(RowCount)("gID").ToString & "};"
                End Select
                ' A failed update is logged without rethrowing and the loop moves on, so some rows
                ' can end up linked while others are not.
                Try
                    gf_ExecuteQuery(Session("cnGlobal"), s_SqlStmt)
                Catch ex As Exception
                    gp_LogExceptionHandler(ex, False, "")
                End Try
            ElseIf i_ExpenseOrService = 1 Then
                Select Case UCase(Session("gs_DataProvider"))
                    Case "JET"
                        s_SqlStmt = "UPDATE TimeEntry SET "
                        s_SqlStmt = s_SqlStmt & "VendorBillID = '{" & gf_ExecuteQueryScalar("SELECT VendorBillID FROM VendorBill WHERE BillNumber='" & Strings.Replace(txtBillNo.Text, "'", "''") & "';", Session("cnGlobal")) & "}' "
                        s_SqlStmt = s_SqlStmt & " WHERE TEID ='{" & dt.Rows(RowCount)("gID").ToString & "}';"

                    Case Else
                        s_SqlStmt = "UPDATE TimeEntry SET "
                        s_SqlStmt = s_SqlStmt & "VendorBillID = '{" & gf_ExecuteQueryScalar("SELECT VendorBillID FROM VendorBill WHERE BillNumber='" & Strings.Replace(txtBillNo.Text, "'", "''") & "';", Session("cnGlobal")) & "}' "
                        s_SqlStmt = s_SqlStmt & " WHERE TEID ={" & dt.Rows(RowCount)("gID").ToString & "};"
                End Select
                ' Same handling as the expense branch: the failure is logged and the remaining
                ' rows are still processed.
                Try
                    gf_ExecuteQuery(Session("cnGlobal"), s_SqlStmt)
                Catch ex As Exception
                    gp_LogExceptionHandler(ex, False, "")
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes a cost or bill rate into pRate, chosen by pIsBillRate. The project comes from txtProj
    ''' and the employee from txtVendorID. If no row is read, pRate keeps whatever value the caller
    ''' passed in.
    ''' </summary>
    Private Sub fp_GetCostRateBillRateFromActEmp(ByVal sProjectID As String, ByVal sEmployeeID As String,
                                                          ByVal ActivityId As String, ByRef pRate As Double, ByVal pIsBillRate As Boolean)
        Dim VarQuery As String
        Dim result As Object
        Dim reader As IDataReader = Nothing

        Try
            VarQuery = "SELECT ACRateSwitch FROM project WHERE ProjectID='" & Strings.Replace(txtProj.Text.Trim, "'", "''") & "'"
            result = gf_ExecuteQueryScalar(VarQuery, Session("cnGlobal"))
            ' The empty check comes first because CBool of an empty string would throw. A project
            ' with no ACRateSwitch value falls through to the employee rates.
            If result <> "" AndAlso CBool(result) Then
                VarQuery = "SELECT AC_CostRate, AC_BillRate FROM Activity WHERE ActivityID='" & Strings.Replace(ActivityId, "'", "''") & "'"
                reader = gf_ExecuteReader(VarQuery, Session("cnGlobal"))
                If reader.Read Then
                    If pIsBillRate Then
                        pRate = CDbl(reader("AC_BillRate"))
                    Else
                        pRate = CDbl(reader("AC_CostRate"))
                    End If
                End If
                gp_CloseReader(reader)
            Else
                ' Only employee records flagged IsSub = -1 match, so an employee without that flag
                ' leaves pRate unchanged.
                VarQuery = "SELECT EmpCostRate, EmpBillRate FROM Employee WHERE IsSub=-1 AND EmployeeID='" & Strings.Replace(txtVendorID.Text.Trim, "'", "''") & "'"
                reader = gf_ExecuteReader(VarQuery, Session("cnGlobal"))
                If reader.Read Then
                    If pIsBillRate Then
                        pRate = CDbl(reader("EmpBillRate"))
                    Else
                        pRate = CDbl(reader("EmpCostRate"))
                    End If
                End If
                gp_CloseReader(reader)
            End If
            ' Exit Sub inside Try still runs Finally, which also closes the reader when CDbl
            ' throws on a null rate.
            Exit Sub
        Catch Ex As Exception
            gp_LogExceptionHandler(Ex, False, "")
        Finally
            gp_CloseReader(reader)
        End Try
    End Sub

    '******* Retrieved Corect Bill Number
    Private Function ff_GetCorrectBillNumber() As String
        Dim VarQuery As String, CorrectedBillNumber As String
        ' The bill GUID held in ViewState goes through gf_IsGuidMalformed before it is put into
        ' the query. The stored BillNumber is returned as text.
        VarQuery = "SELECT BillNumber FROM VendorBill WHERE VendorBillID =" & gf_IsGuidMalformed(ViewState("VendorBillGuidID")) & ";"
        CorrectedBillNumber = gf_ExecuteQueryScalar(VarQuery, Session("cnGlobal"))
        Return CorrectedBillNumber
    End Function

    Protected Sub txtProj_TextChanged(sender As Object, e As EventArgs) Handles txtProj.TextChanged
        ' Keeps the items-edit inner tab selected after this postback.
        hdnInnerTabSel.Value = "ItemsEdit"
        ' The old activity belongs to the previous project. The blocks below that need a non-empty
        ' txtActivity run only if fp_FillActExpItems puts a value back.
        txtActivity.Text = ""
        fp_FillActExpItems()
        If txtProj.Text.Trim <> "" And txtActivity.Text.Trim <> "" Then
            If chkdServiceOrExp.Checked Then
                chkXtra.Enabled = True
            ElseIf chkdServiceOrExp.Checked = False Then
                chkXtra.Enabled = True
                Dim sqlstmt As String
                sqlstmt = "SELECT ExpPartofContract FROM PROJECT WHERE PROJECTID= '" & Strings.Replace(txtProj.Text, "'", "''") & "'"
                ' A value of "-1" means expenses are part of the contract, so the item is never
                ' marked extra. Otherwise the expense's billable status decides.
                If gf_ExecuteQueryScalar(sqlstmt, Session("CnGlobal")) = "-1" Then
                    chkXtra.Checked = False
                ElseIf fp_getBillableStatus2(txtActivity.Text, "Expense", txtProj.Text) Then
                    chkXtra.Checked = True
                Else
                    chkXtra.Checked = False
                End If
            End If
        End If

        ' Rates are recalculated only when both the project and the activity are set. With just a
        ' project, focus moves to the activity box.
        If txtActivity.Text.Trim <> "" And txtProj.Text.Trim <> "" Then
            fp_HandleSFS_EFSRates()
            txtActivity.Focus()
        ElseIf txtProj.Text.Trim <> "" Then
            txtActivity.Focus()
        End If
        If txtActivity.Text.Trim <> "" And txtProj.Text.Trim <> "" Then
            If chkdServiceOrExp.Checked Then
                chkBillable.Checked = fp_getBillableStatus2(txtActivity.Text, "Activity", txtProj.Text)
            Else
                chkBillable.Checked = fp_getBillableStatus2(txtActivity.Text, "Expense", txtProj.Text)
            End If
        End If

        ' if i change projects then the projects class id should reset? SCR# 4695
        ' I did this for TE because depending on day users might want a different class
        ViewState("ClassFromProject") = False
        ' An empty ClassID resets the class dropdown to its first entry. An inactive class is
        ' shown in a separate read-only text box, because only active classes go through
        ' gf_HandleMissingComboItem into the dropdown.
        Dim ProjectClassID As String = gf_ExecuteQueryScalar("SELECT ClassID FROM Project WHERE ProjectID='" & Strings.Replace(txtProj.Text, "'", "''") & "';", Session("CnGlobal"))
        If ProjectClassID <> "" Then
            If gf_IsClassFound(ProjectClassID) Then
                If gf_IsClassInActive(ProjectClassID) Then
                    txtInactiveClass.Visible = True
                    ' ReadOnly is lifted only while the text is set and is then restored.
                    txtInactiveClass.ReadOnly = False
                    txtInactiveClass.Text = gf_GetClassName(ProjectClassID)
                    txtInactiveClass.ReadOnly = True
                Else
                    gf_HandleMissingComboItem(ddClassList, ProjectClassID, False, True)
                    txtInactiveClass.Visible = False
                    txtInactiveClass.ReadOnly = True
                End If
                ViewState("ClassFromProject") = True
            End If
        Else
            ddClassList.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Fills txtrate, txtMarkUp, txtAmount and txtClassification from the project, vendor and
    ''' activity. Services take their rate from gp_GetCorrectRates with a fixed zero markup.
    ''' Expenses use gp_GetCorrectExpenseRates and show the direct markup.
    ''' </summary>
    Private Sub fp_HandleSFS_EFSRates()
        Dim pbBillableStatus As Boolean
        Dim pRate As Double = 0, pCost As Double
        Dim pbClassChanged As Boolean = False
        Dim pbRateChanged As Boolean = False
        Dim s_Classification As String = ""
        Dim sSecClasses As String = ""
        Dim dMarkup As Double = 0
        Dim iGrossMU As Integer = 0
        Dim sTempProj As String = ""

        ' Drops a display suffix, so "P100 |. Main St" becomes "P100". IndexOf > 0 means a
        ' separator at position 0 is not treated as a suffix.
        If txtProj.Text.IndexOf(" |. ") > 0 Then
            sTempProj = txtProj.Text.Substring(0, txtProj.Text.IndexOf(" |. "))
        Else
            sTempProj = txtProj.Text.Trim
        End If

        If sTempProj.Length > 0 And sTempProj <> "" Then
            If chkdServiceOrExp.Checked Then
                ' Markup is locked for services and editable for expenses.
                txtMarkUp.ReadOnly = True
                gp_GetCorrectRates(txtVendorID.Text.Trim, gf_CleanString(txtActivity.Text.Trim), sTempProj, pbBillableStatus,
                                     pCost, pRate, "", s_Classification, "", "", 0, -9999, -9999, -9999)
                txtrate.Text = pRate
                txtMarkUp.Text = 0
            Else
                txtMarkUp.ReadOnly = False
                Dim pdDirMarkup As Double = 0, pdGrossMU As Double = 0, pdPurMarkup As Double = 0
                Dim pdReimMarkup As Double = 0
                gp_GetCorrectExpenseRates(sTempProj, txtVendorID.Text.Trim, txtActivity.Text.Trim,
                                          pCost, pRate, pdDirMarkup, pdGrossMU, pdPurMarkup, pdReimMarkup, iGrossMU, s_Classification, sSecClasses)
                txtrate.Text = pRate
                txtMarkUp.Text = pdDirMarkup
            End If
        End If
        ' Amount is units × rate × (1 + markup/100). For example, 8 × 50 × (1 + 10/100) = 440. Val
        ' turns non-numeric units or rate into 0.
        txtAmount.Text = Val(txtUnits.Text) * Val(txtrate.Text) * (1 + CDbl(txtMarkUp.Text) / 100)

        ' When the rate lookup gives no classification, it is derived from the project and vendor
        ' instead.
        If s_Classification = "" Then
            txtClassification.Text = gf_GetClassification("", txtProj.Text, txtVendorID.Text)
        Else
            txtClassification.Text = s_Classification
        End If
    End Sub

    Protected Sub chkFilters_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilters.CheckedChanged
        ' Both the main list and the activity/expense items are refilled so they reflect the new
        ' filter state.
        fp_FillList()
        fp_FillActExpItems()
    End Sub

    ''' <summary>
    ''' Accepts the unbilled-entries prompt. The prompt is hidden and the time-entry panel is shown
    ''' at 130px from the top. The main panels stay disabled while that panel is open, and its
    ''' content is loaded through lnkTD_Click.
    ''' </summary>
    Protected Sub BtnOkPnlMsgOnbilled_Click(sender As Object, e As EventArgs) Handles BtnOkPnlMsgOnbilled.Click
        pnlfrmTE.Style.Add("top", "130px")
        Panel3.Visible = False
        PnlUnbilledTes.Visible = False
        pnlfrmTE.Visible = True
        Panel1.Enabled = False
        pnlVBItemDetails.Enabled = False
        pnlBottom.Enabled = False
        lnkTD_Click(Nothing, Nothing)
    End Sub


    ''' <summary>
    ''' Declines the prompt and re-enables the main panels. The hidden fields record the cancel
    ''' choice for the page to read back.
    ''' </summary>
    Protected Sub BtnCancelPnlMsgOnbilled_Click(sender As Object, e As EventArgs) Handles BtnCancelPnlMsgOnbilled.Click
        Panel1.Enabled = True
        pnlVBItemDetails.Enabled = True
        pnlBottom.Enabled = True
        Panel3.Visible = False
        PnlUnbilledTes.Visible = False
        hdnCancel2.Value = 1
        hdnCancel.Value = 0
        txtVendorID.Focus()
    End Sub

    ''' <summary>
    ''' Sets the two TimeCard approval flags in Session. Both default to True and SUPERVISOR returns
    ''' before any checks. The array starts as 24 ones, meaning allowed, so any missing position
    ''' stays allowed.
    ''' </summary>
    Private Sub fp_GetTimeCardUserSecurity(ByVal UID As String)
        'Alter TimeCard Module User security settings
        Dim ilower As Short
        Dim iUpper As Short
        Dim ilogin_security(23) As Byte 'Record Login Security settings.
        Dim sLSecSettings As String
        Session("giAllowToApproveTEs") = True
        Session("gi_TEAllowApproveOwnTime") = True

        If Session("gs_UserID").ToUpper = "SUPERVISOR" Then
            Exit Sub
        End If

        For iUpper = 0 To (ilogin_security.Length - 1)
            ilogin_security(iUpper) = CByte("1")
        Next iUpper
        sLSecSettings = gf_GetSecuritySettings(8, UID, CType(Session("cnGlobal"), OleDbConnection), True, False)
        ' One Replace pass cannot fill runs of empty fields, because matches do not overlap.
        ' "a|||b" becomes "a|1||b" after the first pass and "a|1|1|b" after the second; the third
        ' pass handles longer runs.
        sLSecSettings = sLSecSettings.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        If Left(sLSecSettings, 1) = "|" Then
            ' Removes the leading pipe and also the last character. For example, "|1|0|" (length
            ' 5) becomes Mid(…, 2, 3) = "1|0".
            sLSecSettings = Mid(sLSecSettings, 2, sLSecSettings.Length - 2)
        End If
        ' Reads every other character, so each setting must be a single digit between pipes. "1|0"
        ' gives positions 0→1 and 1→0.
        For iUpper = 0 To Len(Trim(sLSecSettings)) - 1 Step 2
            Try
                ' The reset to 1 means a character that fails CByte leaves that position allowed.
                ' The Try blocks also absorb writes past index 23.
                ilogin_security(ilower) = CByte("1")
            Catch
            End Try
            Try
                ilogin_security(ilower) = CByte(sLSecSettings.Substring(iUpper, 1))
            Catch
            End Try
            ilower += 1
        Next iUpper
        'If admin or if Security is Off then the user can do everything
        If Session("gb_SecurityOn") = True Then
            If ilogin_security(6) = 0 Then Session("giAllowToApproveTEs") = False
            If ilogin_security(21) = 0 Then Session("gi_TEAllowApproveOwnTime") = False
        End If
    End Sub

    ''' <summary>
    ''' Follows the same parsing as the TimeCard version, but for settings group 10, and sets the
    ''' Expense Log post and approve-own flags. The leading pipe is not stripped here, so digits
    ''' must already sit at even offsets.
    ''' </summary>
    Private Function fp_GetExpenseLogUserSecurity(ByVal UID As String) As Boolean
        'Alter Expense Log Module User security settings
        Dim ilogin_security(23) As Byte 'Record Login Security settings.
        Dim sLSecSettings As String
        Dim ilower As Short
        Dim iUpper As Short
        Session("giELAllowPost") = True
        Session("gi_ELAllowApproveOwnTime") = True
        If Session("gs_UserID").ToUpper = "SUPERVISOR" Then
            Exit Function
        End If

        For iUpper = 0 To (ilogin_security.Length - 1)
            ilogin_security(iUpper) = CByte("1")
        Next iUpper
        sLSecSettings = gf_GetSecuritySettings(10, UID, CType(Session("cnGlobal"), OleDbConnection), True, False)
        sLSecSettings = sLSecSettings.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        For iUpper = 0 To Len(Trim(sLSecSettings)) - 1 Step 2
            Try
                ilogin_security(ilower) = CByte("1")
            Catch ex As Exception
            End Try
            Try
                ilogin_security(ilower) = CByte(sLSecSettings.Substring(iUpper, 1))
            Catch ex As Exception
            End Try
            ilower += 1
        Next iUpper
        'If admin or if Security is Off then the user can do everything
        If Session("gb_SecurityOn") = True Then
            If ilogin_security(6) = 0 Then Session("giELAllowPost") = False
            If ilogin_security(21) = 0 Then Session("gi_ELAllowApproveOwnTime") = False
        End If
    End Function

    Protected Sub FilterEmpVen_Click(sender As Object, e As EventArgs) Handles FilterEmpVen.Click
        ' ReturnURL is cleared before each filter window opens. The last argument names the text
        ' box that receives the chosen value.
        Session("ReturnURL") = ""
        gp_OpenFilterWindow("Employee", Me.Page, "txtVendorID")
    End Sub

    Protected Sub FilterProject_Click(sender As Object, e As EventArgs) Handles FilterProject.Click
        Session("ReturnURL") = ""
        gp_OpenFilterWindow("Project", Me.Page, "txtProj")
    End Sub

    Protected Sub FilterAct_Click(sender As Object, e As EventArgs) Handles FilterAct.Click
        Session("ReturnURL") = ""
        gp_OpenFilterWindow("Activity", Me.Page, "txtActivity")
    End Sub


    Protected Sub FilterExp_Click(sender As Object, e As EventArgs) Handles FilterExp.Click
        Session("ReturnURL") = ""
        ' Expense filtering writes into txtActivity, the same box the activity filter uses.
        gp_OpenFilterWindow("Expense", Me.Page, "txtActivity")
    End Sub

    Protected Sub lnkAttachFiles_Click(sender As Object, e As EventArgs) Handles lnkAttachFiles.Click
        ' The bill GUID string is the attachment key. Without it no script is registered and
        ' nothing opens.
        Dim sFileLinkingFilter As String = Me.ViewState("VendorBillGuidID_AsString").ToString
        Dim sScript As String = "<script language=Javascript> var Wnd=window.open('../FileAttach/FileAttach.aspx?ID=" & sFileLinkingFilter
        ' The entry type enum value tells FileAttach.aspx that the ID refers to a vendor bill.
        sScript = sScript & "&Type=" & FileAttachmentEntryType.VendorBill & "'"
        If sFileLinkingFilter <> "" Then 'set name for user here
            ClientScript.RegisterClientScriptBlock(GetType(WebSuite.frmVendorBills), "MyWin",
                                                   sScript & ",'FileAttach'," & Session("FileLinkingWindowsOpenParams") & ");Wnd.focus()</script>")
        End If
    End Sub
End Class
