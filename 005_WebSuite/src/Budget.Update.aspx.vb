#Region " Imports "

#End Region

Partial Public Class Budget
    Inherits BasePage

    ''' <summary>
    ''' Labour total of the selected budget. fp_FillServiceGrid sets it from the SUM over
    ''' BudgetActivity and uses 0 when that sum is null. The grand total in fp_UpdateBudget and
    ''' fp_SelectBudgetDetails adds it to the misc amount and totalExp. A new page instance serves
    ''' each request, so the field starts at 0 and stays 0 when fp_FillServiceGrid exits early for a
    ''' main project.
    ''' </summary>
    Dim totalLab As Double
    ''' <summary>
    ''' Date literal for the LastUpdated column. Each of the three update methods rebuilds it just
    ''' before it builds its statement, so no value carries over between them.
    ''' </summary>
    Dim fs_LastUpdated As String

    ''' <summary>
    ''' Status list. fp_SelectBudgetDetails selects the stored status in it only when that value is
    ''' listed, and fp_UpdateExistingBudget writes its selected value back to Budget.Status.
    ''' </summary>
    Protected WithEvents ddStatus As Global.System.Web.UI.WebControls.DropDownList

#Region " Update Budget Detail "

    ''' <summary>
    ''' Saves the budget header first, then the line being edited (if any), then refills both grids
    ''' and recomputes the total. The refill comes after the saves so that totalLab and totalExp,
    ''' and the grids, show the values just written. Each Exit Try below jumps past all remaining
    ''' steps, including the refill.
    ''' </summary>
    Private Sub fp_UpdateBudget()
        Dim ls_alertMsg As String
        Dim ld_GrandTotal As Double

        Try

            'Make sure they selected a budget...
            If Me.ddBudgetId.SelectedValue = "" Then
                ' With no budget selected, nothing is saved or refilled. Only the client alert is
                ' registered.
                ls_alertMsg = "No " & Session("Budget_CustomLabel") & " Selected"
                Page.ClientScript.RegisterClientScriptBlock(GetType(Budget), "Alert Message", _
                "<script language = Javascript> BRINOMEXShowModalAlert('" & Session("Budget_CustomLabel") & "','" & ls_alertMsg & "'); </script>")
                Exit Try
            End If

            If Me.txtDone.Text.Trim = "" Then

            End If

            'Note, these are required fields in the database
            If Me.txtMiscAmt.Text.Trim = "" Then Me.txtMiscAmt.Text = 0

            'Update the Existing budget
            fp_UpdateExistingBudget()

            ' A failure to write the event log is swallowed, so the header save already done is
            ' still followed by the line update and the refill.
            Try
                'Add Event Log Entry
                WriteToEventLogFile(Session("gs_UserID").ToString, "Budget", "Modify", Me.ddBudgetId.SelectedValue.Trim & " ")

            Catch ex As Exception
            End Try

            'Set First variable
            Dim ls_alertMsg2 As String
            ls_alertMsg2 = ""

            'Check to see if a BA or BE is selected...
            If Session("BudgetMode") = "Edit Activity" Or Session("BudgetMode") = "Edit Expense" Then

                'Validate Employee ID and GroupID
                If txtEmp.Text = "" And ddEmpGroupId.SelectedValue = "" Then
                    ' The employee-or-group check covers both activity and expense lines. The
                    ' header has already been saved when it fails, so header changes stay saved
                    ' even though the line is not.
                    ls_alertMsg2 = "You must enter a value for either " & _
                        Session("gs_Employee_CusLabels_0") & "ID or " & Session("gs_Employee_CusLabels_0") & " GroupID"
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Budget), "Alert Message", _
                    "<script language = Javascript> BRINOMEXShowModalAlert('" & Session("Budget_CustomLabel") & "','" & ls_alertMsg2 & "'); </script>")
                    Exit Try
                End If

                'Update BA or BE
                If Session("BudgetMode") = "Edit Activity" Then 'Update the existing Budget Activity Item
                    ' This call can return without saving, when the custom fields fail validation
                    ' or when neither an activity nor a group is given. The grids are refilled in
                    ' either case.
                    fp_UpdateBudgetActivity()

                ElseIf Session("BudgetMode") = "Edit Expense" Then 'Update the existing Budget Expense Item
                    fp_UpdateBudgetExpense()

                End If


            End If

            'Finally, lets refill the grids
            fp_FillServiceGrid()
            ' Clears the row selection in the refilled services grid. GridExpense is cleared the
            ' same way below.
            gridService.SelectedIndex = -1

            fp_FillExpenseGrid()
            GridExpense.SelectedIndex = -1

            '------------- Update Grand Total -------------------------------------------

            ld_GrandTotal = 0.0

            ' Labour plus misc amount plus expenses, for example 1200 + 50 + 300 = 1550. A blank
            ' misc amount was set to 0 above. Text that CDbl cannot read throws, and the handler
            ' below logs it, leaving txtTotal unchanged.
            ld_GrandTotal = totalLab + CDbl(txtMiscAmt.Text) + totalExp

            'Put the grand total back on the form
            Me.txtTotal.Text = Format(ld_GrandTotal, "currency")
            txtMiscAmt.Text = Format(txtMiscAmt.Text, "currency")

        Catch ex As Exception
            ' Failures land here, including the one rethrown by fp_UpdateExistingBudget. They are
            ' logged with no message for the user, and the remaining steps do not run.
            gp_LogExceptionHandler(ex, False, "")
        Finally

        End Try
    End Sub

#Region " BUDGET ACTIVITY ITEM "
    ''' <summary>
    ''' Writes the edited BudgetActivity row whose ID is in Session("BAID"). Custom fields are
    ''' checked first. Blank taxes become 0, and either an activity code or an activity group is
    ''' required. The UPDATE then ends with a GUID literal in the form the provider reads.
    ''' </summary>
    Private Sub fp_UpdateBudgetActivity()
        Dim ls_alertMsg As String

        ' The expected types of Other1 to Other3 for activity lines come from ViewState. If the
        ' fields do not match them, the row is not written.
        If Not mdlGProc.gf_ValidateCustomFields(TxtOther1, TxtOther2, TxtOther3, ViewState("Other1TypeBudgetActivity"), ViewState("Other2TypeBudgetActivity"), ViewState("Other3TypeBudgetActivity"), Page, False) Then Exit Sub

        Dim ls_BAID As String = ""
        Dim loutStr As String
        'Get the ID of the selected line item
        If Not Session("BAID") Is Nothing Then
            ' The session ID is passed through gf_IsGuidMalformed, and its result is the text
            ' placed inside the braces of the WHERE clause. Without a session value it stays "".
            loutStr = mdlGProc.gf_IsGuidMalformed(Session("BAID"))
            ls_BAID = loutStr
        End If
        ' Blank tax boxes become 0 so that the numeric tax columns get a number. The 0 also shows
        ' in the boxes when the page comes back.
        If Me.txtTax1.Text = "" Then
            txtTax1.Text = 0
        End If
        If txtTax2.Text = "" Then
            txtTax2.Text = 0
        End If
        If txtTax3.Text = "" Then
            txtTax3.Text = 0
        End If
        ' Needs either an activity code or an activity group, just as an employee or employee
        ' group is needed in fp_UpdateBudget.
        If Me.txtact.Text.Trim = "" And Me.ddAGID.SelectedValue = "" Then
            ls_alertMsg = "You must enter a value for either " & _
                Session("Activity_CustomLabel") & "ID or " & Session("Activity_CustomLabel") & " GroupID"
            Page.ClientScript.RegisterClientScriptBlock(GetType(Budget), "Alert Message", _
            "<script language = Javascript> BRINOMEXShowModalAlert('" & Session("Budget_CustomLabel") & "','" & ls_alertMsg & "'); </script>")
            Exit Sub
        Else
            'A-OK!  Now, Let's update the edited Budget Activity Item
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' Stamped in UTC. SQL Server gets a quoted string, and the other provider gets a
                ' #-delimited date literal.
                fs_LastUpdated = "'" & mdlGProc.MakeUSDATE(System.DateTime.UtcNow, True) & "'"
            Else
                fs_LastUpdated = " #" & mdlGProc.MakeUSDATE(System.DateTime.UtcNow, True) & "# "
            End If

            ' When the percent-done box is blank, PercentComplete is left out of the SET list and
            ' keeps its stored value. In this branch blank hours, rate and cost rate are written
            ' as 0. In Other1 to Other3 quotes are dropped rather than doubled, and the memo goes
            ' through gf_CleanString.
            If Me.txtDone.Text.Trim = "" Then
                fs_SQL = "UPDATE BudgetActivity SET " & _
                        "EmployeeID='" & txtEmp.Text.Trim.Replace("'", "''") & "'," & _
                        "EGID ='" & ddEmpGroupId.SelectedValue.Replace("'", "''") & "'," & _
                        "ActivityID='" & txtact.Text.Replace("'", "''") & "'," & _
                        "AGID='" & ddAGID.SelectedValue.Replace("'", "''") & "'," & _
                        "BADescription='" & txtDesc.Text.Replace("'", "''") & "'," & _
                        "BAHours=" & gf_ConvertNumToUSDecimal(IIf(txtHrs.Text.Trim = "", 0, txtHrs.Text)) & "," & _
                        "BARate=" & gf_ConvertNumToUSDecimal(IIf(txtRate.Text.Trim = "", 0, txtRate.Text)) & "," & _
                        "BACostRate=" & gf_ConvertNumToUSDecimal(IIf(TxtCostRate.Text.Trim = "", 0, TxtCostRate.Text)) & "," & _
                        "BATax1_Rate=" & gf_ConvertNumToUSDecimal(txtTax1.Text) & "," & _
                        "BATax2_Rate=" & gf_ConvertNumToUSDecimal(txtTax2.Text) & "," & _
                        "BATax3_Rate=" & gf_ConvertNumToUSDecimal(txtTax3.Text) & "," & _
                        "Other1='" & TxtOther1.Text.Replace("'", "") & "'," & _
                        "Other2='" & TxtOther2.Text.Replace("'", "") & "'," & _
                        "Other3='" & TxtOther3.Text.Replace("'", "") & "'," & _
                        "BAMemo='" & mdlGProc.gf_CleanString(txtBudget_ItemMemo.Text.Trim) & "'," & _
                        "LastUpdated=" & fs_LastUpdated & " where BAID ="
            Else
                fs_SQL = "UPDATE BudgetActivity Set " & _
                                   "EmployeeID='" & txtEmp.Text.Trim.Replace("'", "''") & "'," & _
                                   "EGID ='" & ddEmpGroupId.SelectedValue.Replace("'", "''") & "'," & _
                                   "ActivityID='" & txtact.Text.Replace("'", "''") & "'," & _
                                   "AGID='" & ddAGID.SelectedValue.Replace("'", "''") & "'," & _
                                   "BADescription='" & txtDesc.Text.Replace("'", "''") & "'," & _
                                   "BAHours=" & gf_ConvertNumToUSDecimal(txtHrs.Text) & "," & _
                                   "BARate=" & gf_ConvertNumToUSDecimal(IIf(txtRate.Text.Trim = "", 0, txtRate.Text)) & "," & _
                                   "BACostRate=" & gf_ConvertNumToUSDecimal(IIf(TxtCostRate.Text.Trim = "", 0, TxtCostRate.Text)) & "," & _
                                   "BATax1_Rate=" & gf_ConvertNumToUSDecimal(txtTax1.Text) & "," & _
                                   "BATax2_Rate=" & gf_ConvertNumToUSDecimal(txtTax2.Text) & "," & _
                                   "BATax3_Rate=" & gf_ConvertNumToUSDecimal(txtTax3.Text) & "," & _
                                   "PercentComplete=" & gf_ConvertNumToUSDecimal(IIf(txtDone.Text.Trim = "", 0, txtDone.Text)) & "," & _
                                   "Other1='" & TxtOther1.Text.Replace("'", "") & "'," & _
                                   "Other2='" & TxtOther2.Text.Replace("'", "") & "'," & _
                                   "Other3='" & TxtOther3.Text.Replace("'", "") & "'," & _
                                   "BAMemo='" & mdlGProc.gf_CleanString(txtBudget_ItemMemo.Text.Trim) & "'," & _
                                   "LastUpdated=" & fs_LastUpdated & " where BAID ="
            End If
            ' Jet takes the key as {guid {...}}, and other providers take it as the quoted, braced
            ' string '{...}'.
            If UCase(Session("gs_DataProvider").ToString) = "JET" Then
                fs_SQL = fs_SQL & " {guid {" & ls_BAID & "}};"
            Else
                fs_SQL = fs_SQL & " '{" & ls_BAID & "}';"
            End If

            ' Runs on the shared connection kept in Session("cnGlobal").
            gf_ExecuteQuery(Session("cnGlobal"), fs_SQL)
        End If
    End Sub
#End Region

#Region " BUDGET EXPENSE ITEM "
    ''' <summary>
    ''' Expense-line counterpart of fp_UpdateBudgetActivity. It works on the row in Session("BEID")
    ''' and checks the custom fields against the expense types in ViewState. It needs an expense
    ''' code or an expense group and turns blank units, cost, markup and taxes into 0 before the
    ''' UPDATE.
    ''' </summary>
    Private Sub fp_UpdateBudgetExpense()
        Dim ls_alertMsg As String

        If Not mdlGProc.gf_ValidateCustomFields(TxtOther1, TxtOther2, TxtOther3, ViewState("Other1TypeBudgetExpense"), ViewState("Other2TypeBudgetExpense"), ViewState("Other3TypeBudgetExpense"), Page, False) Then Exit Sub

        Dim ls_BEID As String = ""
        Dim loutStr As String
        'Get the ID of the selected line item
        If Not Session("BEID") Is Nothing Then
            loutStr = mdlGProc.gf_IsGuidMalformed(Session("BEID"))
            ls_BEID = loutStr
        End If

        ' Needs either an expense code or an expense group. If both are blank, only the alert is
        ' registered.
        If Me.txtExp.Text.Trim = "" And Me.ddXGID.SelectedValue = "" Then
            ls_alertMsg = "You must enter a value for either " & _
                Session("EC_CustomLabel") & "ID or " & Session("EC_CustomLabel") & " GroupID"
            Page.ClientScript.RegisterClientScriptBlock(GetType(Budget), "Alert Message", _
            "<script language = Javascript> BRINOMEXShowModalAlert('" & Session("Budget_CustomLabel") & "','" & ls_alertMsg & "'); </script>")
            Exit Sub
        Else
            'Set Units, Cost, Markup and Tax Rates to ZERO if Blank
            If Me.txtUnit.Text = "" Then txtUnit.Text = 0
            ' Cost and markup, like units just above, become 0 when blank, because they are
            ' written unquoted into numeric columns.
            If Me.txtCost.Text = "" Then txtCost.Text = 0
            If Me.txtMU.Text = "" Then txtMU.Text = 0
            If txtTax1.Text = "" Then
                txtTax1.Text = 0
            End If
            If txtTax2.Text = "" Then
                txtTax2.Text = 0
            End If
            If txtTax3.Text = "" Then
                txtTax3.Text = 0
            End If

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                fs_LastUpdated = "'" & mdlGProc.MakeUSDATE(System.DateTime.UtcNow, True) & "'"
            Else
                fs_LastUpdated = " #" & mdlGProc.MakeUSDATE(System.DateTime.UtcNow, True) & "# "
            End If

            ' As with activity lines, a blank percent-done box leaves PercentComplete unchanged,
            ' and a filled one writes it.
            If Me.txtDone.Text.Trim = "" Then
                fs_SQL = "UPDATE BudgetExpense SET " & _
                                    "EmployeeID='" & txtEmp.Text.Replace("'", "''") & "', " & _
                                    "EGID ='" & ddEmpGroupId.SelectedValue.Replace("'", "''") & "'," & _
                                    "ExpID='" & txtExp.Text.Trim.Replace("'", "''") & "'," & _
                                    "XGID='" & ddXGID.SelectedValue.Replace("'", "''") & "'," & _
                                    "BEDescription='" & txtDesc.Text.Replace("'", "''") & "'," & _
                                    "BEUnits=" & gf_ConvertNumToUSDecimal(txtUnit.Text) & "," & _
                                    "BEAmt=" & gf_ConvertNumToUSDecimal(txtCost.Text) & "," & _
                                    "BEMarkup=" & gf_ConvertNumToUSDecimal(txtMU.Text) & "," & _
                                    "BETax1_Rate=" & gf_ConvertNumToUSDecimal(txtTax1.Text) & "," & _
                                    "BETax2_Rate=" & gf_ConvertNumToUSDecimal(txtTax2.Text) & "," & _
                                    "BETax3_Rate=" & gf_ConvertNumToUSDecimal(txtTax3.Text) & "," & _
                                    "Other1='" & TxtOther1.Text.Replace("'", "") & "'," & _
                                    "Other2='" & TxtOther2.Text.Replace("'", "") & "'," & _
                                    "Other3='" & TxtOther3.Text.Replace("'", "") & "'," & _
                                    "BEMemo='" & mdlGProc.gf_CleanString(txtBudget_ItemMemo.Text.Trim) & "'," & _
                                    "LastUpdated=" & fs_LastUpdated & " where BEID ="
            Else
                fs_SQL = "UPDATE BudgetExpense SET " & _
                                    "EmployeeID='" & txtEmp.Text.Replace("'", "''") & "', " & _
                                    "EGID ='" & ddEmpGroupId.SelectedValue.Replace("'", "''") & "'," & _
                                    "ExpID='" & txtExp.Text.Trim.Replace("'", "''") & "'," & _
                                    "XGID='" & ddXGID.SelectedValue.Replace("'", "''") & "'," & _
                                    "BEDescription='" & txtDesc.Text.Replace("'", "''") & "'," & _
                                    "BEUnits=" & gf_ConvertNumToUSDecimal(txtUnit.Text) & "," & _
                                    "BEAmt=" & gf_ConvertNumToUSDecimal(txtCost.Text) & "," & _
                                    "BEMarkup=" & gf_ConvertNumToUSDecimal(txtMU.Text) & "," & _
                                    "BETax1_Rate=" & gf_ConvertNumToUSDecimal(txtTax1.Text) & "," & _
                                    "BETax2_Rate=" & gf_ConvertNumToUSDecimal(txtTax2.Text) & "," & _
                                    "BETax3_Rate=" & gf_ConvertNumToUSDecimal(txtTax3.Text) & "," & _
                                    "Other1='" & TxtOther1.Text.Replace("'", "") & "'," & _
                                    "Other2='" & TxtOther2.Text.Replace("'", "") & "'," & _
                                    "Other3='" & TxtOther3.Text.Replace("'", "") & "', " & _
                                    "PercentComplete=" & gf_ConvertNumToUSDecimal(txtDone.Text) & "," & _
                                    "BEMemo='" & mdlGProc.gf_CleanString(txtBudget_ItemMemo.Text.Trim) & "'," & _
                                    "LastUpdated=" & fs_LastUpdated & " where BEID ="
            End If
            ' Same provider-specific GUID literal as for activity lines.
            If UCase(Session("gs_DataProvider").ToString) = "JET" Then
                fs_SQL = fs_SQL & " {guid {" & ls_BEID & "}};"
            Else
                fs_SQL = fs_SQL & " '{" & ls_BEID & "}';"
            End If

            gf_ExecuteQuery(Session("cnGlobal"), fs_SQL)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Writes the header fields of the selected budget back to Budget. Approval is stored in
    ''' IsLocked as -1, or 0 when not ticked. fp_SelectBudgetDetails reads it back with CBool, and
    ''' the ChkApprovedOnly filter tests IsLocked &lt;&gt; 0, so both treat the -1 as approved.
    ''' </summary>
    Private Sub fp_UpdateExistingBudget()
        Dim li_Lock As Short

        If chkApprove.Checked = True Then
            li_Lock = -1
        Else
            li_Lock = 0
        End If

        If UCase(Session("gs_DataProvider")) = "SQL" Then
            fs_LastUpdated = "'" & mdlGProc.MakeUSDATE(System.DateTime.UtcNow, True) & "'"
        Else
            fs_LastUpdated = " #" & mdlGProc.MakeUSDATE(System.DateTime.UtcNow, True) & "# "
        End If


        ' Both branches build the same statement. Only the form of fs_LastUpdated, chosen above,
        ' differs between providers.
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            fs_SQL = "UPDATE Budget SET " & _
                    "BudgetGroupDesc='" & txtBudgetDesc.Text.Replace("'", "''") & "'," & _
                    "EmployeeID ='" & txtCreatedby.Text.Trim.Replace("'", "''") & "'," & _
                    "Status='" & ddStatus.SelectedValue.Replace("'", "''") & "'," & _
                    "FSID='" & ddSFS.SelectedValue.Replace("'", "''") & "'," & _
                    "FSExpID='" & ddEFS.SelectedValue.Replace("'", "''") & "'," & _
                    "IsLocked =" & li_Lock & "," & _
                    "BudgetMiscAmt =" & gf_ConvertNumToUSDecimal(Me.txtMiscAmt.Text.Trim) & "," & _
                    "LastUpdated=" & fs_LastUpdated & " WHERE BudgetID ='" & ddBudgetId.SelectedValue.Replace("'", "''") & "'"
        Else
            fs_SQL = "UPDATE Budget SET " & _
                    "BudgetGroupDesc='" & txtBudgetDesc.Text.Replace("'", "''") & "'," & _
                    "EmployeeID ='" & txtCreatedby.Text.Trim.Replace("'", "''") & "'," & _
                    "Status='" & ddStatus.SelectedValue.Replace("'", "''") & "'," & _
                    "FSID='" & ddSFS.SelectedValue.Replace("'", "''") & "'," & _
                    "FSExpID='" & ddEFS.SelectedValue.Replace("'", "''") & "'," & _
                    "IsLocked =" & li_Lock & "," & _
                    "BudgetMiscAmt =" & gf_ConvertNumToUSDecimal(Me.txtMiscAmt.Text.Trim) & "," & _
                    "LastUpdated=" & fs_LastUpdated & " WHERE BudgetID ='" & ddBudgetId.SelectedValue.Replace("'", "''") & "'"

        End If

        ' A failure is rethrown, so fp_UpdateBudget's handler logs it and skips the event log
        ' entry, the line update and the grid refill.
        Try
            gf_ExecuteQuery(Session("cnGlobal"), fs_SQL)
        Catch ex As Exception
            Throw
        End Try

    End Sub

#End Region

End Class
