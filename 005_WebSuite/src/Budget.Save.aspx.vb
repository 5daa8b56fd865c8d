Imports System.IO
Imports System.Math
Imports System.Net.Mail
Imports BQTimeLock2017Netx64

Partial Public Class Budget
    Inherits BasePage

#Region "Declares"
#Region "Declare Variable"
    ''' <summary>
    ''' Inserts new budget activity and expense rows from the edit form, then resets the page for
    ''' the next entry. fp_AddActivity and fp_AddExpense clear or keep the form, set BudgetMode to a
    ''' New mode and switch which grid and toggle button are active. lnkSave_Click calls
    ''' fp_SaveActivityExpense, which validates the form, builds one INSERT chosen by BudgetMode and
    ''' runs it. It then refills both grids and calls one of the Add methods again. The mb_Saved
    ''' field carries success back to lnkSave_Click, which then moves BudgetMode to the matching
    ''' Edit mode so the new row is updated rather than inserted twice.
    ''' </summary>
    Dim totalMisc As Double
    ''' <summary>
    ''' Set True only after an INSERT runs without error. The page object is created for each
    ''' request, so this starts False on every postback, and lnkSave_Click reads it once the save
    ''' attempt is over.
    ''' </summary>
    Dim mb_Saved As Boolean
#End Region

#Region "Declare Controls"
    ''' <summary>
    ''' In ProjectToBudget Main mode, new rows take their BudgetID from this list instead of from
    ''' ddBudgetId.
    ''' </summary>
    Protected WithEvents ddCProjectID As Global.System.Web.UI.WebControls.DropDownList
#End Region

#End Region

#Region "SubProcedures"

    ''' <summary>
    ''' Prepares the form for a new activity. Fields are cleared only when BudgetMode is empty. When
    ''' a mode is already set, as after a save, the values already entered stay as a starting point
    ''' for the next row.
    ''' </summary>
    Private Sub fp_AddActivity()

        If Session("BudgetMode") = "" Then ' On new activity do not keep all items entered previous
            txtEmp.Text = ""
            TxtOther1.Text = ""
            TxtOther2.Text = ""
            TxtOther3.Text = ""
            txtTax1.Text = ""
            txtTax2.Text = ""
            txtTax3.Text = ""
            ddEmpGroupId.SelectedValue = ""
            txtact.Text = ""
            ddAGID.SelectedValue = ""
            txtDesc.Text = ""
            txtHrs.Text = ""
            txtRate.Text = ""
            TxtCostRate.Text = ""
            txtDone.Text = ""
            txtBudget_ItemMemo.Text = ""
        End If

        ' In ProjectToBudget mode the toggle buttons are left as they are. Otherwise the disabled
        ' button marks the list being worked on, here the service list.
        If Not Request.QueryString("ProjectToBudget") Is Nothing AndAlso _
                Request.QueryString("ProjectToBudget") = "true" Then
        Else
            btnService.Enabled = False
            btnExpense.Enabled = True
        End If

        gridService.Visible = True
        GridExpense.Visible = False

        lnkCancel.Enabled = True
        Session("BudgetMode") = "New Activity"
        HideShowCombos()

        ' CBool of a missing permission gives False. Example: AllowUpdate_Budget is True, but the
        ' budget is approved (chkApproveChkd True) and AllowUpdateApproved_Budget is False, so
        ' Save ends up disabled.
        lnkSave.Enabled = CBool(Session("AllowUpdate_Budget"))
        If Session("chkApproveChkd") = True And Session("AllowUpdateApproved_Budget") = False Then
            lnkSave.Enabled = False
        End If

        fp_ShowHideControls()

        fp_FillServiceGrid()
    End Sub
    ''' <summary>
    ''' Mirror of fp_AddActivity for expenses. It uses the same clearing rule and permission checks,
    ''' but it shows the expense grid, disables the expense button as the current-list marker and
    ''' sets BudgetMode to New Expense.
    ''' </summary>
    Private Sub fp_AddExpense()

        If Session("BudgetMode") = "" Then ' On new Expense do not keep all items entered previous
            txtEmp.Text = ""
            ddEmpGroupId.SelectedValue = ""
            txtExp.Text = ""
            txtact.Text = ""
            ddXGID.SelectedValue = ""
            txtDesc.Text = ""
            txtUnit.Text = ""
            txtCost.Text = ""
            txtMU.Text = ""
            txtTax1.Text = ""
            txtTax2.Text = ""
            txtTax3.Text = ""
            TxtOther1.Text = ""
            TxtOther2.Text = ""
            TxtOther3.Text = ""
            txtBudget_ItemMemo.Text = ""
        End If

        If Not Request.QueryString("ProjectToBudget") Is Nothing AndAlso _
                Request.QueryString("ProjectToBudget") = "true" Then
        Else
            btnService.Enabled = True
            btnExpense.Enabled = False
        End If

        gridService.Visible = False
        GridExpense.Visible = True

        lnkCancel.Enabled = True
        Session("BudgetMode") = "New Expense"
        HideShowCombos()
        lnkSave.Enabled = CBool(Session("AllowUpdate_Budget"))
        If Session("chkApproveChkd") = True And Session("AllowUpdateApproved_Budget") = False Then
            lnkSave.Enabled = False
        End If
        fp_ShowHideControls()
        fp_FillExpenseGrid()
    End Sub
    ''' <summary>
    ''' fp_SaveActivityExpense ends by calling fp_AddActivity or fp_AddExpense unless a check
    ''' rejects the row. On return, BudgetMode is therefore New Activity or New Expense, and that
    ''' tells this handler which kind was just saved.
    ''' </summary>
    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        fp_SaveActivityExpense()

        'If we are on a main project deal with loading current main project values. 
        If Not Request.QueryString("ProjectToBudget") Is Nothing AndAlso _
                Request.QueryString("ProjectToBudget") = "true" AndAlso _
                Not Request.QueryString("pType") Is Nothing AndAlso _
                Request.QueryString("pType") = "Main" Then

            ' budProjectID must be in the query string, or ToString throws. This reload runs
            ' whether or not the save succeeded.
            fp_GetBudgetDetailsForMain(Request.QueryString("budProjectID").ToString, "", "")


            If Session("BudgetMode") = "New Activity" Then 'Disable all drop downs so newly created values do not disappear from the screen
                fp_disableDDsforMain(True)
            Else
                fp_disableDDsforMain(False)
            End If
        End If

        ' Everything below applies only to a successful insert. A rejected or failed save leaves
        ' BudgetMode and Save as the earlier steps set them.
        If Not mb_Saved Then Exit Sub

        btnExpense.Enabled = True
        btnService.Enabled = True
        ' Save is turned off and Update follows the permission, so the same row cannot be inserted
        ' a second time.
        lnkSave.Enabled = False
        lnkUpdate.Enabled = CBool(Session("AllowUpdate_Budget"))

        ' Example: after an activity save, BudgetMode is New Activity and becomes Edit Activity.
        ' Any other value, including New Expense, becomes Edit Expense.
        If Session("BudgetMode") = "New Activity" Then
            Session("BudgetMode") = "Edit Activity"
        Else
            Session("BudgetMode") = "Edit Expense"
        End If

    End Sub
    ''' <summary>
    ''' Each failed check registers a client alert and returns before the grids are refilled. Once
    ''' past the budget check, every path without an early exit ends by resetting both grids and the
    ''' form.
    ''' </summary>
    Private Sub fp_SaveActivityExpense()

        Dim msg As String
        Dim l_SaveGuid As String
        Dim ls_ProjectID As String = ""

        Dim us_Date As String

        ' An employee ID or an employee group is required for both activities and expenses, so
        ' this check runs before BudgetMode is looked at.
        If txtEmp.Text = "" And ddEmpGroupId.SelectedValue = "" Then
            msg = "You must enter a value for either " & Session("gs_Employee_CusLabels_0") & "ID or " & Session("gs_Employee_CusLabels_0") & " GroupID"
            Page.ClientScript.RegisterClientScriptBlock(GetType(Budget), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('" & Session("Budget_CustomLabel") & "','" & msg & "'); </script>")
            Exit Sub
        End If

        ' The existing budget is written before the new row is checked, so it is updated even when
        ' a later check rejects the row.
        fp_UpdateExistingBudget()

        ' A new row needs a parent: either a budget picked in ddBudgetId, or Main mode, where
        ' ddCProjectID supplies it.
        If ddBudgetId.SelectedValue <> "" OrElse (Not Request.QueryString("ProjectToBudget") Is Nothing AndAlso _
                Request.QueryString("ProjectToBudget") = "true" AndAlso _
                    Not Request.QueryString("pType") Is Nothing AndAlso _
                    Request.QueryString("pType") = "Main") Then

            ' LastUpdated is the current UTC time. SQL Server takes the date as a quoted string,
            ' and other providers, such as JET, take it between # signs.
            us_Date = MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True)

            If Session("gs_DataProvider").toUpper = "SQL" Then
                us_Date = "'" & us_Date & "'"
            Else
                us_Date = "#" & us_Date & "#"
            End If

            If txtDone.Text.Trim() = "" Then
            End If

            ' Only the two New modes insert. In any other mode nothing is written, but the grids
            ' and form are still reset below.
            If Session("BudgetMode") = "New Activity" Then

                If txtact.Text.Trim() = "" And ddAGID.SelectedValue = "" Then
                    msg = "You must enter a value for either " & Session("Activity_CustomLabel") & "ID or " & Session("Activity_CustomLabel") & " GroupID"
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Budget), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('" & Session("Budget_CustomLabel") & "','" & msg & "'); </script>")
                    Exit Sub
                End If

                'Custom labels: validate the custom fields
                If Not gf_ValidateCustomFields(TxtOther1, TxtOther2, TxtOther3, _
                        Me.ViewState("Other1TypeBudgetActivity"), Me.ViewState("Other2TypeBudgetActivity"), Me.ViewState("Other3TypeBudgetActivity"), Page, False) Then
                    Exit Sub
                End If


                ' BAID is written in braces, while Session BAID keeps it without them. This
                ' matches the select in gridService_SelectedIndexChanged, which adds the braces
                ' itself.
                l_SaveGuid = System.Guid.NewGuid.ToString
                ' Blank tax boxes are set to 0 in the textboxes themselves, so the form also shows
                ' 0 after the save.
                If txtTax1.Text = "" Then txtTax1.Text = "0"
                If txtTax2.Text = "" Then txtTax2.Text = "0"
                If txtTax3.Text = "" Then txtTax3.Text = "0"

                If Not Request.QueryString("ProjectToBudget") Is Nothing AndAlso _
                Request.QueryString("ProjectToBudget") = "true" AndAlso _
                Not Request.QueryString("pType") Is Nothing AndAlso _
                Request.QueryString("pType") = "Main" Then
                    ls_ProjectID = ddCProjectID.SelectedValue
                Else
                    ls_ProjectID = ddBudgetId.SelectedValue
                End If

                Try
                    'Create the insert statement
                    If txtDone.Text.Trim() = "" Then
                        ' When percent complete is blank, the PercentComplete column is left out
                        ' of the INSERT rather than given a value. Text goes through fp_SqlText
                        ' and numbers through gf_ConvertNumToUSDecimal, while single quotes are
                        ' removed from Other1 to Other3.
                        fs_SQL = "INSERT INTO BudgetActivity" & _
                        "(BAID,BudgetID,EmployeeID,EGID,ActivityID,AGID,BADescription,BAHours,BARate,BACostRate,BATax1_Rate,BATax2_Rate,BATax3_Rate,Other1,Other2,Other3,LastUpdated,BAMemo) VALUES('{" & l_SaveGuid & "}','" & fp_SqlText(ls_ProjectID) & "','" & fp_SqlText(txtEmp.Text.Trim()) & "','" & fp_SqlText(ddEmpGroupId.SelectedValue) & "','" & fp_SqlText(txtact.Text.Trim()) & "','" & fp_SqlText(ddAGID.SelectedValue) & "','" & fp_SqlText(txtDesc.Text) & "'," & gf_ConvertNumToUSDecimal(txtHrs.Text) & "," & _
                        gf_ConvertNumToUSDecimal(txtRate.Text) & "," & gf_ConvertNumToUSDecimal(TxtCostRate.Text) & "," & gf_ConvertNumToUSDecimal(txtTax1.Text) & "," & gf_ConvertNumToUSDecimal(txtTax2.Text) & "," & gf_ConvertNumToUSDecimal(txtTax3.Text) & ",'" & TxtOther1.Text.Replace("'", "") & "','" & TxtOther2.Text.Replace("'", "") & "','" & TxtOther3.Text.Replace("'", "") & "'," & us_Date & ",'" & IIf(txtBudget_ItemMemo.Text.Trim = "", DBNull.Value, gf_CleanString(txtBudget_ItemMemo.Text.Trim)) & "')"
                    Else
                        fs_SQL = "INSERT INTO BudgetActivity" & _
                        "(BAID,BudgetID,EmployeeID,EGID,ActivityID,AGID,BADescription,BAHours,BARate,BACostRate,BATax1_Rate,BATax2_Rate,BATax3_Rate,Other1,Other2,Other3,LastUpdated,PercentComplete,BAMemo) VALUES('{" & l_SaveGuid & "}','" & fp_SqlText(ls_ProjectID) & "','" & fp_SqlText(txtEmp.Text.Trim()) & "','" & fp_SqlText(ddEmpGroupId.SelectedValue) & "','" & fp_SqlText(txtact.Text.Trim()) & "','" & fp_SqlText(ddAGID.SelectedValue) & "','" & fp_SqlText(txtDesc.Text) & "'," & gf_ConvertNumToUSDecimal(txtHrs.Text) & "," & _
                        gf_ConvertNumToUSDecimal(txtRate.Text) & "," & gf_ConvertNumToUSDecimal(TxtCostRate.Text) & "," & gf_ConvertNumToUSDecimal(txtTax1.Text) & "," & gf_ConvertNumToUSDecimal(txtTax2.Text) & "," & gf_ConvertNumToUSDecimal(txtTax3.Text) & ",'" & TxtOther1.Text.Replace("'", "") & "','" & TxtOther2.Text.Replace("'", "") & "','" & TxtOther3.Text.Replace("'", "") & "'," & us_Date & "," & gf_ConvertNumToUSDecimal(txtDone.Text) & ",'" & IIf(txtBudget_ItemMemo.Text.Trim = "", DBNull.Value, gf_CleanString(txtBudget_ItemMemo.Text.Trim)) & "')"
                    End If

                    gf_ExecuteQuery(Session("cnGlobal"), fs_SQL)
                    ' The key is stored only after the query returns, so a failed insert leaves
                    ' the previous BAID and mb_Saved untouched.
                    Session("BAID") = l_SaveGuid
                    mb_Saved = True

                    ' A failure writing the event log is ignored, so the insert still counts as
                    ' saved.
                    Try
                        'Write to the event log file

                        WriteToEventLogFile(Session("gs_UserID").ToString, _
                                                          "Budget", _
                                                          "New", _
                                                          CStr(ddBudgetId.SelectedValue.Trim) & " " & _
                                                          CStr(txtact.Text.Trim) & " " & _
                                                          CStr(ddAGID.SelectedValue.Trim))
                    Catch ex As Exception

                    End Try
                Catch ex As Exception
                    ' Any error while building or running the insert shows this alert and leaves
                    ' mb_Saved False.
                    msg = "Unable to save the " & Session("Activity_CustomLabel") & " record."
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Budget), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('" & Session("Budget_CustomLabel") & "','" & msg & "'); </script>")
                Finally

                End Try

                ' These lines run whether the insert succeeded or failed. An enabled service
                ' button makes the end of this method call fp_AddActivity.
                btnService.Enabled = True
                btnExpense.Enabled = False


            ElseIf Session("BudgetMode") = "New Expense" Then

                ' These are set before the checks below. The disabled service button later sends
                ' this method to fp_AddExpense.
                btnService.Enabled = False
                btnExpense.Enabled = True

                If txtExp.Text.Trim() = "" And ddXGID.SelectedValue = "" Then
                    msg = "You must enter a value for either " & Session("EC_CustomLabel") & "ID or " & Session("EC_CustomLabel") & " GroupID"
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Budget), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('" & Session("Budget_CustomLabel") & "','" & msg & "'); </script>")
                    Exit Sub
                End If

                'Custom labels: validate the custom fields
                If Not gf_ValidateCustomFields(TxtOther1, TxtOther2, TxtOther3, _
                        Me.ViewState("Other1TypeBudgetExpense"), Me.ViewState("Other2TypeBudgetExpense"), Me.ViewState("Other3TypeBudgetExpense"), Page, False) Then
                    Exit Sub
                End If

                l_SaveGuid = System.Guid.NewGuid.ToString

                Try
                    ' Blank unit, cost, markup and tax boxes become 0, so every numeric column in
                    ' the INSERT gets a value.
                    If txtUnit.Text = "" Then txtUnit.Text = "0"
                    If txtCost.Text = "" Then txtCost.Text = "0"
                    If txtMU.Text = "" Then txtMU.Text = "0"
                    If txtTax1.Text = "" Then txtTax1.Text = "0"
                    If txtTax2.Text = "" Then txtTax2.Text = "0"
                    If txtTax3.Text = "" Then txtTax3.Text = "0"

                    If Not Request.QueryString("ProjectToBudget") Is Nothing AndAlso _
                    Request.QueryString("ProjectToBudget") = "true" AndAlso _
                    Not Request.QueryString("pType") Is Nothing AndAlso _
                    Request.QueryString("pType") = "Main" Then
                        ls_ProjectID = ddCProjectID.SelectedValue
                    Else
                        ls_ProjectID = ddBudgetId.SelectedValue
                    End If

                    'Create the insert statement
                    If txtDone.Text.Trim() = "" Then
                        ' Same column rule as for activities: PercentComplete is included only
                        ' when its box has text.
                        fs_SQL = "INSERT INTO BudgetExpense" & _
                            "(BEID,BudgetID,EmployeeID,EGID,ExpID,XGID,BEDescription,BEUnits,BEAmt,BEMarkup,BETax1_Rate,BETax2_Rate,BETax3_Rate,Other1,Other2,Other3,LastUpdated,BEMemo) VALUES('{" & l_SaveGuid & "}','" & fp_SqlText(ls_ProjectID) & "','" & fp_SqlText(txtEmp.Text.Trim()) & "','" & fp_SqlText(ddEmpGroupId.SelectedValue) & "','" & fp_SqlText(txtExp.Text.Trim()) & "','" & fp_SqlText(ddXGID.SelectedValue) & "','" & fp_SqlText(txtDesc.Text) & "'," & gf_ConvertNumToUSDecimal(txtUnit.Text) & "," & _
                              gf_ConvertNumToUSDecimal(txtCost.Text) & "," & gf_ConvertNumToUSDecimal(txtMU.Text) & "," & gf_ConvertNumToUSDecimal(txtTax1.Text) & "," & gf_ConvertNumToUSDecimal(txtTax2.Text) & "," & gf_ConvertNumToUSDecimal(txtTax3.Text) & ",'" & TxtOther1.Text.Replace("'", "") & "','" & TxtOther2.Text.Replace("'", "") & "','" & TxtOther3.Text.Replace("'", "") & "'," & us_Date & ",'" & IIf(txtBudget_ItemMemo.Text.Trim = "", DBNull.Value, gf_CleanString(txtBudget_ItemMemo.Text.Trim)) & "')"
                    Else
                        fs_SQL = "INSERT INTO BudgetExpense" & _
                            "(BEID,BudgetID,EmployeeID,EGID,ExpID,XGID,BEDescription,BEUnits,BEAmt,BEMarkup,BETax1_Rate,BETax2_Rate,BETax3_Rate,Other1,Other2,Other3,LastUpdated,PercentComplete,BEMemo) VALUES('{" & l_SaveGuid & "}','" & fp_SqlText(ls_ProjectID) & "','" & fp_SqlText(txtEmp.Text.Trim()) & "','" & fp_SqlText(ddEmpGroupId.SelectedValue) & "','" & fp_SqlText(txtExp.Text.Trim()) & "','" & fp_SqlText(ddXGID.SelectedValue) & "','" & fp_SqlText(txtDesc.Text) & "'," & gf_ConvertNumToUSDecimal(txtUnit.Text) & "," & _
                            gf_ConvertNumToUSDecimal(txtCost.Text) & "," & gf_ConvertNumToUSDecimal(txtMU.Text) & "," & gf_ConvertNumToUSDecimal(txtTax1.Text) & "," & gf_ConvertNumToUSDecimal(txtTax2.Text) & "," & gf_ConvertNumToUSDecimal(txtTax3.Text) & ",'" & TxtOther1.Text.Replace("'", "") & "','" & TxtOther2.Text.Replace("'", "") & "','" & TxtOther3.Text.Replace("'", "") & "'," & us_Date & "," & gf_ConvertNumToUSDecimal(txtDone.Text) & ",'" & IIf(txtBudget_ItemMemo.Text.Trim = "", DBNull.Value, gf_CleanString(txtBudget_ItemMemo.Text.Trim)) & "')"
                    End If

                    gf_ExecuteQuery(Session("cnGlobal"), fs_SQL)

                    ' As with BAID, the session keeps the GUID without braces, and mb_Saved is set
                    ' only after the query returns.
                    Session("BEID") = l_SaveGuid
                    mb_Saved = True
                    Try
                        WriteToEventLogFile(Session("gs_UserID").ToString, _
                                                      "Budget", _
                                                      "New", _
                                                      CStr(ddBudgetId.SelectedValue.Trim) & " " & _
                                                      CStr(txtExp.Text.Trim) & " " & _
                                                      CStr(ddXGID.SelectedValue.Trim))
                    Catch ex As Exception

                    End Try


                Catch ex As Exception
                    msg = "Unable to save the " & Session("EC_CustomLabel") & " record."
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Budget), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('" & Session("Budget_CustomLabel") & "','" & msg & "'); </script>")
                Finally

                End Try

            End If

        Else
            'If we are on a main project budget and were unable to load the budget we were not able to add any records
            If Not Request.QueryString("ProjectToBudget") Is Nothing AndAlso _
                Request.QueryString("ProjectToBudget") = "true" AndAlso _
                Not Request.QueryString("pType") Is Nothing AndAlso _
                Request.QueryString("pType") = "Main" Then
            Else
                ' Outside Main mode, a missing budget gets an alert. In Main mode, a budget that
                ' could not be loaded adds nothing and shows no message.
                msg = "You can not add " & Session("Activity_CustomLabel") & " without " & Session("Budget_CustomLabel") & "ID"
                Page.ClientScript.RegisterClientScriptBlock(GetType(Budget), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('" & Session("Budget_CustomLabel") & "','" & msg & "'); </script>")
            End If
        End If

        ' Both grids return to their first page with no row selected before they are refilled.
        gridService.CurrentPageIndex = 0
        gridService.SelectedIndex = -1
        fp_FillServiceGrid()
        GridExpense.CurrentPageIndex = 0
        GridExpense.SelectedIndex = -1
        fp_FillExpenseGrid()

        Dim myTNumericSum As Double

        ' The sum is taken only after both grids are refilled and is shown in the current
        ' culture's currency format.
        myTNumericSum = totalLab + totalMisc + totalExp
        txtTotal.Text = Format(myTNumericSum, "currency")

        ' Save is disabled here, then fp_AddActivity or fp_AddExpense re-enables it according to
        ' the permissions for the next entry. After a successful insert, lnkSave_Click disables it
        ' again.
        lnkSave.Enabled = False
        If btnService.Enabled = True Then
            fp_AddActivity()
        Else
            fp_AddExpense()
        End If

        HideShowCombos()
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value stays inside a SQL string literal, and Nothing becomes an
    ''' empty string. Example: O'Neil becomes O''Neil.
    ''' </summary>
    Private Function fp_SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function
#End Region

End Class
