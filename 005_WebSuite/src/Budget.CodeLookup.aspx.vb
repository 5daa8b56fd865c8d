Imports System.Data.OleDb
Imports BQTime2017Net.Employees
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Configuration


Partial Public Class Budget
    Inherits BasePage

#Region "Populate Activity Code"

    ''' <summary>
    ''' Fills description, hours, bill and cost rates, taxes and memo for the typed activity.
    ''' The sources apply in order (Employee, Activity, FeeScheduleDetail, then activity minimum
    ''' hours), each later one overwriting the earlier. A blank activity code hands off to
    ''' fp_SFS_ActGrp.
    ''' </summary>
    Private Sub fp_ActivityCode()
        ' OPEN SECTION
        Dim bFeeScheduleDetailFoundMatchedData As Boolean = False
        Dim bIsEmployeeGroupDetailMatched As Boolean = False
        Dim bIsEmployeeMatched As Boolean = False

        Dim sVal As String = Nothing
        Dim sCostVal As String = Nothing
        Dim sGetHours As String = ""
        Dim sGetRate As String
        Dim sAllowZeroRatesSetting As String
        Dim dRateActivity As Object = 0.0
        Dim dCostRateActivity As Object = 0.0
        Dim sSelectedSfsEmpGid As String = ""
        Dim sFirstGroupPriority As String = ""

        Try
            'EA-801 if admin in setting has allow key GENERAL_ALLOW_ZERO_RATES_IN_SFS
            sAllowZeroRatesSetting = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_ALLOW_ZERO_RATES_IN_SFS", "0", False, "", False)

            If txtact.Text.Trim <> "" Then
                ddAGID.SelectedValue = ""
                ' Show Rate from employee table
                If txtEmp.Text <> "" Then
                    ' Clearing the group here means the EGID filter below is skipped whenever
                    ' an employee is typed.
                    ddEmpGroupId.SelectedValue = ""
                    Try
                        'jira ts-1149 error in changed rate is showing on SFS
                        fs_SQL = "Select * from Employee where EmployeeID = '" & txtEmp.Text.Trim.Replace("'", "''") & "'"
                        f_Reader = gf_ExecuteReader(fs_SQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                        ' If several rows come back, the last one wins. If none do, the rate
                        ' boxes keep their values.
                        Do While f_Reader.Read()
                            txtRate.Text = f_Reader("EmpBillRate") & ""
                            TxtCostRate.Text = f_Reader("EmpCostRate") & ""
                        Loop
                        gp_CloseReader(f_Reader)

                        ' Hours are reset only when the employee lookup completes without
                        ' error.
                        txtHrs.Text = 0
                    Catch ex As Exception
                        gp_LogExceptionHandler(ex, False, "")
                    Finally
                        gp_CloseReader(f_Reader)
                    End Try
                End If

                ' Show Rate from activity table
                fs_SQL = "SELECT * FROM Activity WHERE ActivityID = '" & txtact.Text.Trim.Replace("'", "''") & "'"
                f_Reader = gf_ExecuteReader(fs_SQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                Do While f_Reader.Read()
                    txtDesc.Text = f_Reader("ActivityDescription") & ""
                    'Start T20120322.0001
                    If chkGetRatesFromActivity.Checked = True Then
                        txtHrs.Text = f_Reader("AC_MinHours") & ""
                        dRateActivity = f_Reader("AC_BillRate")
                        dCostRateActivity = f_Reader("AC_CostRate")
                    End If

                    'End T20120322.0001
                    txtTax1.Text = f_Reader("Tax1_Rate") & ""
                    txtTax2.Text = f_Reader("Tax2_Rate") & ""
                    txtTax3.Text = f_Reader("Tax3_Rate") & ""
                    ' Read regardless of the checkbox; this feeds the hours override at the
                    ' end.
                    sGetHours = f_Reader("AC_MinHours") & ""
                    txtBudget_ItemMemo.Text = CRTF2Text(f_Reader("AC_Memo") & "")

                Loop
                gp_CloseReader(f_Reader)

                If IsDBNull(dRateActivity) = False Then
                    'start T20120322.0001
                    If chkGetRatesFromActivity.Checked = True Then
                        ' If no Activity row was read, dRateActivity is still 0 and the rate
                        ' box shows 0.
                        txtRate.Text = CType(CDbl(dRateActivity), String)
                    End If
                End If
                If IsDBNull(dCostRateActivity) = False Then
                    If chkGetRatesFromActivity.Checked = True Then
                        TxtCostRate.Text = CType(CDbl(dCostRateActivity), String)
                        'end T20120322.0001
                    End If
                End If

                '' Show Rate from FeeScheduleDetail table according to FSID
                If ddSFS.SelectedValue <> "" Then
                    Dim iRecCnt As Integer
                    'Jira ts-1135 Not showing the correct rate on search results
                    fs_SQL = "SELECT ActivityID,FSBillRate,EmployeeID,EGID,AGID,FSMinHours,FSCostRate,PriorityNumber FROM FeeScheduleDetail where FSID = '" & ddSFS.SelectedValue.Replace("'", "''") & "' order by PriorityNumber"
                    f_Dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), fs_SQL, 1, 10, CType(Session("MaximumRecords"), Integer), True)
                    If ddEmpGroupId.SelectedValue <> "" Then
                        ' With a group selected, only rows with that EGID stay. If there are
                        ' none, the table is emptied, nothing matches, and the fallback below
                        ' runs.
                        If f_Dt.Select("EGID='" & ddEmpGroupId.SelectedValue.Replace("'", "''") & "'").Length > 0 Then
                            f_Dt = f_Dt.Select("EGID='" & ddEmpGroupId.SelectedValue.Replace("'", "''") & "'").CopyToDataTable()
                        Else
                            f_Dt = New DataTable()
                        End If
                    End If
                    iRecCnt = f_Dt.Rows.Count()
                    '''''''''End Jira ts-1135
                    Dim sActId As String = ""
                    Dim sEmpGrpIdEmp As String = ""
                    Dim sEmpId As String = ""
                    Dim sRowBillRate As String
                    Dim sRowCostRate As String
                    Dim sRowHours As String
                    If iRecCnt > 0 Then
                        Dim i As Int16 = 0
                        Do While i < iRecCnt
                            ' Item indexes follow the SELECT column order: 0 ActivityID, 1
                            ' FSBillRate, 2 EmployeeID, 3 EGID, 4 AGID, 5 FSMinHours, 6
                            ' FSCostRate, 7 PriorityNumber. Reordering the SELECT changes
                            ' which value lands in each variable.
                            sActId = Me.f_Dt.Rows(i).Item(0).ToString.Trim
                            sRowBillRate = Me.f_Dt.Rows(i).Item(1).ToString
                            sRowCostRate = Me.f_Dt.Rows(i).Item(6).ToString
                            sEmpId = Me.f_Dt.Rows(i).Item(2).ToString.Trim
                            sEmpGrpIdEmp = Me.f_Dt.Rows(i).Item(3).ToString.Trim
                            sGetRate = Me.f_Dt.Rows(i).Item(4).ToString.Trim
                            sRowHours = Me.f_Dt.Rows(i).Item(5).ToString

                            'Priority code added
                            sSelectedSfsEmpGid = Me.f_Dt.Rows(i).Item(7).ToString
                            ' The counter is incremented before the match tests. As an Int16
                            ' it overflows past 32767 rows.
                            i = i + 1

                            If sEmpId = "" Then
                                If gf_ExecuteQueryScalar("Select count(*) from EmployeeGroupDetail where EGID= '" & sEmpGrpIdEmp.Replace("'", "''") & "' and EmployeeID='" & txtEmp.Text.Trim.Replace("'", "''") & "'", CType(Session("cnGlobal"), OleDb.OleDbConnection)) > 0 Then
                                    bIsEmployeeGroupDetailMatched = True
                                Else
                                    bIsEmployeeGroupDetailMatched = False
                                End If
                                ' Inside the empty-employee branch, this is true only when no
                                ' employee was typed either.
                                If sEmpId = txtEmp.Text.Trim Then
                                    bIsEmployeeMatched = True
                                Else
                                    bIsEmployeeMatched = False
                                End If
                            Else
                                bIsEmployeeGroupDetailMatched = False
                            End If

                            ' A row matches when its employee side fits and its activity
                            ' equals the code or belongs to the row's AGID group, or when its
                            ' EGID equals the selected employee group and its activity equals
                            ' the code. When an employee is typed, ddEmpGroupId was cleared
                            ' above, so the last clause can only hold when no employee is
                            ' given. VB And/Or do not short-circuit, so the
                            ' ActivityGroupDetail count query runs for every row.
                            If ((((sEmpId = txtEmp.Text.Trim) And (sEmpId <> "")) Or IIf(txtEmp.Text.Trim = "", bIsEmployeeMatched, bIsEmployeeGroupDetailMatched)) _
                                And ((sActId = txtact.Text.Trim) Or gf_ExecuteQueryScalar("Select count(*) from ActivityGroupDetail where AGID= '" & sGetRate.Replace("'", "''") & "' and ActivityID='" & txtact.Text.Trim.Replace("'", "''") & "'", CType(Session("cnGlobal"), OleDb.OleDbConnection)) > 0)) _
                                Or ((sEmpGrpIdEmp = ddEmpGroupId.SelectedValue) And (sEmpGrpIdEmp <> "") And (sActId = txtact.Text.Trim)) Then


                                bFeeScheduleDetailFoundMatchedData = True

                                If sRowHours = "" Then
                                    txtHrs.Text = 0
                                Else
                                    txtHrs.Text = sRowHours
                                End If

                                ' bIsEmployeeGroupDetailMatched is set only on group rows that
                                ' contain the employee. When it is set, only the row whose
                                ' PriorityNumber equals the first matching group row supplies
                                ' rates; rows arrive in ascending PriorityNumber order, so this
                                ' is the lowest matching number. Otherwise each matching
                                ' row overwrites the previous one, so the highest
                                ' PriorityNumber wins.
                                If bIsEmployeeGroupDetailMatched Then
                                    If sFirstGroupPriority = "" Then sFirstGroupPriority = sSelectedSfsEmpGid
                                    'if ES-318 error found in rate new code added then updating rate into rate cost box
                                    If sFirstGroupPriority <> "" Then
                                        If sSelectedSfsEmpGid = sFirstGroupPriority Then
                                            sVal = sRowBillRate
                                            sCostVal = sRowCostRate
                                        End If
                                    End If  'end ES-318
                                Else

                                    sVal = sRowBillRate
                                    sCostVal = sRowCostRate
                                End If

                                'End Priority

                            End If
                        Loop
                    End If
                    ' show rates in textbox
                    If bFeeScheduleDetailFoundMatchedData = True Then

                        ' A rate of "0" is applied only when GENERAL_ALLOW_ZERO_RATES_IN_SFS
                        ' is "-1"; otherwise the earlier rate stays. The test compares text,
                        ' so "0.00" counts as non-zero and is applied. An empty rate is never
                        ' applied.
                        If sVal <> "" AndAlso ((sVal = "0" And sAllowZeroRatesSetting = "-1") Or (sVal <> "0")) Then
                            txtRate.Text = sVal
                        End If


                        If sCostVal <> "" AndAlso ((sCostVal = "0" And sAllowZeroRatesSetting = "-1") Or (sCostVal <> "0")) Then
                            TxtCostRate.Text = sCostVal
                        End If


                    End If

                    ' No fee-schedule row matched. With the checkbox off, rates come from the
                    ' employee if one is typed and from the activity otherwise, and hours
                    ' reset to 0.
                    If bFeeScheduleDetailFoundMatchedData = False Then
                        ' Activity Code as search key , Get Bill Rate or Cost From Employee Table if empid given in Textbox ...
                        If ((Not chkGetRatesFromActivity.Checked)) Then
                            If txtEmp.Text.Trim <> "" Then
                                fs_SQL = "SELECT * FROM Employee WHERE EmployeeID = '" & txtEmp.Text.Trim.Replace("'", "''") & "'"
                                f_Reader = gf_ExecuteReader(fs_SQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                                Do While f_Reader.Read()
                                    txtRate.Text = f_Reader("EmpBillRate") & ""
                                    TxtCostRate.Text = f_Reader("EmpCostRate") & ""
                                Loop
                                gp_CloseReader(f_Reader)
                            Else
                                ' get bill rate from activity
                                fs_SQL = "SELECT * FROM Activity WHERE ActivityID = '" & txtact.Text.Trim.Replace("'", "''") & "'"
                                f_Reader = gf_ExecuteReader(fs_SQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                                Do While f_Reader.Read()
                                    txtRate.Text = f_Reader("AC_BillRate") & ""
                                    TxtCostRate.Text = f_Reader("AC_CostRate") & ""
                                Loop
                                gp_CloseReader(f_Reader)
                            End If
                            txtHrs.Text = 0
                        End If
                    End If
                End If

                ' The activity's minimum hours always override hours set by the employee,
                ' fee-schedule or fallback steps above. Exit Sub still runs the Finally block.
                If sGetHours <> "" Then
                    txtHrs.Text = sGetHours
                    Exit Sub
                End If

                '' Ended Get Hours from Either Activity or FeeScheduleDetail According to input..
            Else ' Start T20160704.0001 & T20160705.0001
                fp_SFS_ActGrp()
            End If
            ' END SECTION

        Catch ex As Exception
            ' Errors are logged, not rethrown, and boxes already filled keep their values.
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(f_Reader)
        End Try
    End Sub

    'Start jira ts-965
    Private Sub fp_GetCostRateBillRateFromActEmp(ByVal sProjectID As String, ByVal sEmployeeID As String, ByVal ActivityId As String, ByRef pRate As Double, ByVal pIsBillRate As Boolean)
        ' OPEN SECTION
        Dim f_Reader As System.Data.IDataReader = Nothing
        Dim fs_SQL As String
        Dim FoundACRateswitchforProject As Object
        Try
            ' When the project's ACRateSwitch is true, pRate comes from the activity;
            ' otherwise it comes from the employee, and only if IsSub=-1. pIsBillRate picks
            ' the bill rate over the cost rate. If no row is read, pRate keeps the caller's
            ' value.
            fs_SQL = "select ACRateSwitch from project where ProjectID='" & sProjectID.Trim.Replace("'", "''") & "'"
            FoundACRateswitchforProject = gf_ExecuteQueryScalar(fs_SQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            If FoundACRateswitchforProject <> "" And CType(FoundACRateswitchforProject, Boolean) = True Then
                fs_SQL = "SELECT AC_CostRate, AC_BillRate FROM Activity WHERE ActivityID='" & ActivityId.Replace("'", "''") & "'"
                f_Reader = gf_ExecuteReader(fs_SQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                Do While f_Reader.Read()
                    If pIsBillRate Then
                        pRate = f_Reader("AC_BillRate")
                    Else
                        pRate = f_Reader("AC_CostRate")
                    End If
                Loop
            Else
                fs_SQL = "SELECT EmpCostRate, EmpBillRate FROM Employee WHERE IsSub=-1 AND EmployeeID='" & sEmployeeID.Trim.Replace("'", "''") & "'"
                f_Reader = gf_ExecuteReader(fs_SQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                Do While f_Reader.Read()
                    If pIsBillRate Then
                        pRate = f_Reader("EmpBillRate")
                    Else
                        pRate = f_Reader("EmpCostRate")
                    End If
                Loop
            End If
            ' END SECTION

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            ' Any error is logged, not rethrown, and pRate keeps whatever was set before
            ' it.
            gp_CloseReader(f_Reader)
        End Try
    End Sub
    'End jira ts-965

#End Region

#Region "Populate Expense Code"

    ''' <summary>
    ''' Fills description, cost, markup, taxes and memo from Expense, then lets matching
    ''' FeeScheduleDetailExp rows overwrite them, and resets units to 1.
    ''' </summary>
    Private Sub fp_ExpenseCode()
        ' OPEN SECTION
        Dim bIsEmployeeGroupDetailMatched As Boolean = False
        Dim bIsEmployeeMatched As Boolean = False

        Dim dTotalCost As Double

        If txtExp.Text.Trim <> "" Then
            ' Cleared on every lookup, so an earlier expense group never carries into a new
            ' one.
            ddXGID.SelectedValue = "" 'Added Extra to reset the Expense GroupID Everytime!!!!
            Dim sTax1 As String
            Dim sTax2 As String
            Dim sTax3 As String
            Dim sMU As String
            Try
                ' Show the Expense costs from Expense Tbl
                ' Wipe out the EGID from Dropdown on new ExpID search
                fs_SQL = "SELECT * FROM Expense WHERE ExpID = '" & txtExp.Text.Trim.Replace("'", "''") & "'"
                f_Reader = gf_ExecuteReader(fs_SQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                Do While f_Reader.Read()

                    txtDesc.Text = f_Reader("ExpDescription") & ""
                    txtCost.Text = f_Reader("ExpCost") & ""
                    txtMU.Text = f_Reader("ExpMarkup") & ""

                    txtTax1.Text = f_Reader("Tax1_Rate") & ""
                    txtTax2.Text = f_Reader("Tax2_Rate") & ""
                    txtTax3.Text = f_Reader("Tax3_Rate") & ""
                    txtBudget_ItemMemo.Text = CRTF2Text(f_Reader("Exp_Memo") & "")

                Loop
                gp_CloseReader(f_Reader)

                ' Show the values from FeeScheduleDetailExp table
                If ddEFS.SelectedValue <> "" Then

                    fs_SQL = "Select ExpID,ExpCost,Amount,EmployeeID,FSExpMarkup,EGID,XGID,Tax1_Rate,Tax2_Rate,Tax3_Rate from FeeScheduleDetailExp where FSExpID = '" & ddEFS.SelectedValue.Replace("'", "''") & "' order by ExpID desc"
                    f_Dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), fs_SQL, 1, 10, CType(Session("MaximumRecords"), Integer), True)
                    Dim iRecCnt As Integer = f_Dt.Rows.Count()

                    Dim sValQty As String
                    Dim sValExp As String
                    Dim sEmpId As String = ""
                    Dim sEmpGrpIdEmp As String = ""
                    Dim sXGID As String
                    If iRecCnt > 0 Then
                        Dim i As Int16 = 0
                        Do While i < iRecCnt
                            ' Item indexes follow the SELECT order: 0 ExpID, 1 ExpCost (read
                            ' into sValQty), 2 Amount, 3 EmployeeID, 4 FSExpMarkup, 5 EGID, 6
                            ' XGID, 7 to 9 Tax1 to Tax3.
                            Dim sExpenseCode = Me.f_Dt.Rows(i).Item(0).ToString.Trim
                            sValQty = Me.f_Dt.Rows(i).Item(1).ToString
                            sValExp = Me.f_Dt.Rows(i).Item(2).ToString
                            sEmpId = Me.f_Dt.Rows(i).Item(3).ToString.Trim
                            sMU = Me.f_Dt.Rows(i).Item(4).ToString
                            sEmpGrpIdEmp = Me.f_Dt.Rows(i).Item(5).ToString.Trim
                            sXGID = Me.f_Dt.Rows(i).Item(6).ToString.Trim

                            sTax1 = Me.f_Dt.Rows(i).Item(7).ToString
                            sTax2 = Me.f_Dt.Rows(i).Item(8).ToString
                            sTax3 = Me.f_Dt.Rows(i).Item(9).ToString

                            i = i + 1

                            ' Here we are Checking whether EmployeeID Fatched From the FeeScheduleDetail_Exp table[Second DropDown] is NULL/Blank or not
                            ' If empid is NULL in FeeScheduleDetail_Exp then Checking whether empid exist in EmployeeGroupDetail[EGID].
                            ' if exist then flag=True else False
                            ' Priority 1 Code Starts Here

                            If sEmpId = "" Then
                                'change for img-266 : Employee Group Detail contain employee or not?
                                If gf_ExecuteQueryScalar("Select count(*) from EmployeeGroupDetail where EGID= '" & sEmpGrpIdEmp.Replace("'", "''") & "' and EmployeeID='" & txtEmp.Text.Trim.Replace("'", "''") & "'", CType(Session("cnGlobal"), OleDb.OleDbConnection)) > 0 Then
                                    ' Each flag is updated only on the branch that the IIf
                                    ' below reads for this row, so the match test never sees a
                                    ' stale value.
                                    bIsEmployeeGroupDetailMatched = True
                                Else
                                    bIsEmployeeGroupDetailMatched = False
                                End If

                                'Priority 1 Ends here
                                ' Here we are checking whether empid originally exist in 2nd dropDown(FeeScheduleDetail_Exp) is the same with the empid given in Employee Textbox
                            ElseIf sEmpId = txtEmp.Text.Trim Then
                                bIsEmployeeMatched = True   ' BOOLEAN VALUE SET
                            Else
                                bIsEmployeeMatched = False
                            End If
                            'Priority 2 Starts Here.

                            ' OR condition code written for ES-321

                            If (IIf(sEmpId = "", bIsEmployeeGroupDetailMatched, bIsEmployeeMatched) _
                                And ((sExpenseCode = txtExp.Text.Trim) Or gf_ExecuteQueryScalar("Select count(*) from ExpenseGroupDetail where XGID= '" & sXGID.Replace("'", "''") & "' and ExpID='" & txtExp.Text.Trim.Replace("'", "''") & "'", CType(Session("cnGlobal"), OleDb.OleDbConnection)) > 0)) _
                                Or ((sEmpGrpIdEmp = ddEmpGroupId.SelectedValue) And (sEmpGrpIdEmp <> "") And (sExpenseCode = txtExp.Text.Trim)) Then

                                ' Each matching row overwrites the boxes. Rows come in
                                ' descending ExpID order, so the last match in that order
                                ' wins. The EGID clause compares against ddEmpGroupId, which
                                ' this method does not clear.
                                txtCost.Text = sValQty
                                txtMU.Text = sMU
                                txtTax1.Text = sTax1
                                txtTax2.Text = sTax2
                                txtTax3.Text = sTax3
                            End If
                        Loop
                    End If
                End If
                ' Tax code starts here
                ' Check the validation for Tax Related Values are Originally pre-exist in DB or not
                ' If new TaxCode inserted for current ExpID it will be calculated from here.
                txtUnit.Text = 1 'Cost Unit
                txtDone.Text = ""

                If txtCost.Text = "" Then txtCost.Text = 0

                Dim TaxValue1 As Double
                Dim TaxValue2 As Double
                Dim TaxValue3 As Double
                Dim MarkValue As Double

                If txtMU.Text <> "" Then
                    ' Percent text is converted implicitly. Non-numeric text throws, and the
                    ' empty Catch leaves the boxes as already filled.
                    MarkValue = txtMU.Text / 100
                Else
                    MarkValue = 0
                End If

                If txtTax1.Text <> "" Then
                    TaxValue1 = txtTax1.Text / 100
                Else
                    TaxValue1 = 0
                End If

                If txtTax2.Text <> "" Then
                    TaxValue2 = txtTax2.Text / 100
                Else
                    TaxValue2 = 0
                End If

                If txtTax3.Text <> "" Then
                    TaxValue3 = txtTax3.Text / 100
                Else
                    TaxValue3 = 0
                End If

                ' Markup is applied before taxes, and the three taxes add together. For
                ' example, 1 unit at cost 100 with 10% markup and taxes of 5% and 7% gives 100
                ' x 1.10 x 1.12 = 123.2.
                dTotalCost = (Convert.ToDouble(txtUnit.Text) * Convert.ToDouble(txtCost.Text)) * (1 + MarkValue) * (1 + TaxValue1 + TaxValue2 + TaxValue3)

                ' Tax calculation code ends here, In this code-piece we have calculated the tax amounts
            Catch ex As Exception

            Finally
                gp_CloseReader(f_Reader)
            End Try

        End If ' IF txtExp.Text.Trim <> Nothing  ends here

        ' END SECTION
    End Sub

#End Region


#Region "Delete"

    ''Start jira ts-1120 add generate invoice button and check this functionality on add/delete button
    ''' <summary>
    ''' add the functionality according to the invoice generate button
    ''' </summary>
    Private Sub lnkDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkDelete.Click
        ' The delete runs before the reload, so the refreshed list no longer shows the removed
        ' lines.
        Me.fp_DeleteActivityExpense()
        Session("BudgetMode") = ""
        ' Start T20111026.0001
        If GridExpense.Visible = True Then
            ' The visible grid decides which list is reloaded: the expense list when
            ' GridExpense shows, the activity list otherwise.
            Me.fp_AddExpense() 'Added On 12th July 2011 : Repopulate Data after Delete
        Else
            Me.fp_AddActivity() 'Added On 12th July 2011 : Repopulate Data after Delete
        End If
        ' End T20111026.0001
    End Sub
    ''end jira ts-1120 add generate invoice button and check this functionality on add/delete button

#End Region

End Class
