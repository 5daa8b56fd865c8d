Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Web.UI.DataVisualization.Charting
Imports System.Web
Imports BQTimeLock2017Netx64

Partial Public Class EL1
    Inherits BasePage
    Implements System.Web.UI.ICallbackEventHandler


    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a single-quoted SQL literal, and
    ''' turns Nothing into an empty string so callers need no null check. Example: O'Neil becomes
    ''' O''Neil.
    ''' </summary>
    Private Shared Function fs_SqlText(ByVal pValue As String) As String
        If pValue Is Nothing Then Return String.Empty
        Return pValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Only text that parses as a GUID gets through, with surrounding whitespace ignored and braces
    ''' optional. It comes back in the hyphenated 36-character form without braces, and callers wrap
    ''' it in '{...}' or {guid {...}} themselves. Anything unparsable, including Nothing, becomes an
    ''' empty string, so the raw input never reaches the query text.
    ''' </summary>
    Private Shared Function fs_SqlGuid(ByVal pValue As String) As String
        Dim lg_Value As Guid
        If pValue IsNot Nothing AndAlso Guid.TryParse(pValue.Trim(), lg_Value) Then Return lg_Value.ToString()
        Return String.Empty
    End Function

    ''' <summary>
    ''' Validates the expense-log form and works out the billable, approval, reimbursable, cost,
    ''' markup, tax and memo values. It then builds and runs either an UPDATE keyed by txtELID
    ''' (pIsExisting True) or an INSERT under a new GUID. Validation failures return False before
    ''' anything is written, most of them after showing an alert. The result lives in the
    ''' function-name variable fp_updateEL, which stays False unless a write path sets it True.
    ''' </summary>
    Private Function fp_updateEL(ByVal pIsExisting As Boolean) As Boolean


        Dim ls_ELID, ls_Cmd As String
        Dim li_CheckDate As Integer
        Dim li_MUFlag As Int16
        Dim li_EmpCost As Int16
        Dim li_Approved As Int16
        Dim li_BillFlag As Int16
        Dim li_ReimFlag As Int16
        Dim li_PaidFlag As Int16
        Dim li_XtraFlag As Int16
        Dim li_ApprovalStatus As Int16
        Dim li_ELPosted, li_Posted As Int16
        Dim li_memoRequired As Int16
        Dim lb_ExpPartOfContract As Boolean
        Dim ld_UnitsSQL, ld_CurrencyMultiplier, ld_TotalAmtCharged As Decimal
        Dim ld_tempELCost, ld_tempELTax1, ld_tempELTax2, ld_tempELTax3, ld_tempMarkUp, ld_markupSQL As Decimal
        Dim ld_CostRateRaw, ld_tempELTax1Raw, ld_tempELTax2Raw, ld_tempELTax3Raw As Decimal
        Dim ld_ForeignCostSQL, ld_EmplpoyeeReimbRate, ld_CostSQLWithoutTaxCalcAndMU, ld_CostSQLForeignWithoutTaxCalcAndMU As Decimal
        Dim ld_taxTotal As Double
        Dim ld_UnitsRegAssigned, ld_UnitsEntered As Double
        Dim ld_UnitsRegAssignedSQL As Double
        Dim lb_CheckWarnMsgUnits As Boolean

        Dim ls_Day, ls_Month, ls_Year As String
        Dim ls_Employee, ls_Project, ls_ExpenseTemp, ls_EntryDate As String
        Dim ls_ExpLogDescription, ls_Summary_Exp As String
        Dim ls_ELMemo, ls_1stApprID, ls_ClassID, ls_ClassID_Select As String
        Dim ls_Tax1 As String
        Dim ls_ELPaidDate As String
        Dim ls_IncomeAccount, ls_ExpenseAccount As String
        Dim lb_Blank As Boolean
        Dim lb_AddedAPBefore, lb_AddedEMPAPBefore As Boolean
        Dim ls_EmpCurrency, ls_EmpAutoApproveExpense As String
        Dim ls_TaxFlagValue, ls_MarkUpRate, ls_ProjFSExpID As String
        Dim ldr_EntryDetails As IDataReader
        Dim ls_Error As String
        Dim ls_UnitsSQL, ls_MUSql, ls_ForeignCost As String
        Dim ls_Other1, ls_Other2, ls_Other3, ls_Other4, ls_Other5, ls_Other6, ls_ContractCheckMsg As String
        Dim ls_CostRate As String
        Dim ls_CSTM_Fields() As System.Web.UI.WebControls.TextBox
        Dim ls_CSTM_Fields_Names() As String
        Dim ls_SubConChecked As String
        Dim ls_UpdateQueryforGuid As String
        Dim ls_ELMemoHidden, ls_predefinedELMemo, ls_getMemo As String
        Dim lb_ELMemoHidden As Boolean
        Dim ls_ELLinkedEmpAPApproveStatus As String
        Dim ls_sqlAP As String
        Dim lb_ELLinkedToAP As Boolean
        Dim ls_TempField As String
        Dim ls_ExpLogUpdate, ls_ExpLogInsert, ls_ExpLogInsertValues As String

        txtBufferState.Value = "0"

        ' VB's Or does not short-circuit, so all three boxes are tested and any one empty aborts.
        ' The alert is injected as a script block calling BRINOMEXShowModalAlert with the page
        ' title.
        If txtExpense.Text = String.Empty Or txtEmpProj.Text = String.Empty Or txtEmpProj2.Text = String.Empty Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Me.Page.Title & "','Please enter required fields.'); </script>")
            Return False
        End If

        ' The unknown expense ID is cleared from the box, so the user has to enter a valid one
        ' before the next attempt.
        If Not gf_IsExpenseExists(txtExpense.Text.Trim()) Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Me.Page.Title & "','The Expense you entered does not exist.'); </script>")
            txtExpense.Text = ""
            Return False
        End If

        ' With the compliance flag set, a user may save only entries whose employee ID is their
        ' own. Which box holds the employee depends on cmbViewBy: index 1 puts it in txtEmpProj2,
        ' any other index in txtEmpProj, matching the mapping applied further down. Example:
        ' viewing by index 0 with txtEmpProj holding someone else's ID is refused.
        If Me.ViewState("DCAA_Compliant") = True Then
            If cmbViewBy.SelectedIndex <> 1 AndAlso Session("gs_UserID") <> txtEmpProj.Text.Trim() Then
                If Me.ViewState("DCAA_Compliant") = True Then
                    Alert.Show("DCAA Compliant setting is enabled in 'Global Setting' screen. You cannot save/modify time entry with this " & Session("gs_Employee_CusLabels_0") & " ID.", , , , Me.Page.Title)
                End If
                Return False
            ElseIf cmbViewBy.SelectedIndex = 1 AndAlso Session("gs_UserID") <> txtEmpProj2.Text.Trim() Then
                If Me.ViewState("DCAA_Compliant") = True Then
                    Alert.Show("DCAA Compliant setting is enabled in 'Global Setting' screen. You cannot save/modify time entry with this " & Session("gs_Employee_CusLabels_0") & " ID.", , , , Me.Page.Title)
                End If
                Return False
            End If
        End If

        ' Initialize field variables.
        ls_ELID = String.Empty
        ls_EntryDate = String.Empty
        ls_ELPaidDate = String.Empty
        ls_Employee = String.Empty
        ls_Project = String.Empty
        ls_ExpenseTemp = String.Empty
        ls_ExpLogDescription = String.Empty
        ls_ClassID_Select = String.Empty
        ls_IncomeAccount = ""
        ls_ExpenseAccount = ""
        ls_ClassID = String.Empty
        ld_tempELCost = Decimal.Zero
        ld_tempELTax1 = Decimal.Zero
        ld_tempELTax2 = Decimal.Zero
        ld_tempELTax3 = Decimal.Zero

        li_MUFlag = 0
        li_EmpCost = 0
        li_XtraFlag = 0
        li_BillFlag = 0
        li_Approved = 0
        lb_AddedEMPAPBefore = False
        lb_AddedAPBefore = False
        ls_SubConChecked = String.Empty

        ls_ELMemo = ""
        li_ApprovalStatus = 0
        li_ReimFlag = 0
        li_PaidFlag = 0
        ls_Tax1 = String.Empty
        ls_TaxFlagValue = String.Empty
        ls_1stApprID = String.Empty
        ld_CostRateRaw = Decimal.Zero
        ld_tempELTax1Raw = Decimal.Zero
        ld_tempELTax2Raw = Decimal.Zero
        ld_tempELTax3Raw = Decimal.Zero
        ld_markupSQL = Decimal.Zero
        ld_ForeignCostSQL = Decimal.Zero
        ls_Other1 = ""
        ls_Other2 = ""
        ls_Other3 = ""
        ls_Other4 = ""
        ls_Other5 = ""
        ls_Other6 = ""
        ldr_EntryDetails = Nothing
        ls_Error = ""
        lb_Blank = False
        ls_MUSql = ""
        ls_ForeignCost = ""
        ls_Cmd = ""
        ls_UnitsSQL = ""
        lb_ELMemoHidden = False
        ls_ContractCheckMsg = ""

        ' The record key comes only from the txtELID box. An empty key on an update does not abort
        ' here. It only sets lb_Blank and queues a message, and lb_Blank later decides whether
        ' txtMsg is displayed.
        ls_ELID = Me.txtELID.Text

        If ls_ELID.Trim() = "" And pIsExisting Then
            lb_Blank = True
            ls_Error &= "Lost pointer to record. Select data again from grid." & vbCrLf
        End If

        ' The date is split into day, month and year and rebuilt with gf_ConvertDateToString.
        ' These lines sit outside every Try, so an unparsable txtNewDate makes CDate throw out of
        ' the method.
        ls_Day = CDate(txtNewDate.Text).Day
        ls_Month = CDate(txtNewDate.Text).Month
        ls_Year = CDate(txtNewDate.Text).Year

        ls_EntryDate = mdlGProc.gf_ConvertDateToString(
            ls_Day, ls_Month, ls_Year)
        ' li_CheckDate is today minus the entry date in whole days: positive for past entries,
        ' negative for future ones. Example: an entry dated 10 days ago gives 10, one dated 3 days
        ' ahead gives -3.
        li_CheckDate = DateDiff(DateInterval.Day, CDate(ls_EntryDate), CDate(Now.ToShortDateString()))

        ' When date adjustment is not allowed, the limits come from the session values
        ' DATE_ENT_OLDER_EXP for past dates and DATE_ENT_GREATER_EXP for future ones. Example:
        ' with a past limit of 7, li_CheckDate = 10 is refused but 7 passes, because the test is
        ' strictly greater than. A future value of -3 is negated and compared as 3 against the
        ' future limit.
        If Session("giELAllowAdjustDate") = False Then
            Dim sEntIfMore As Integer = Session("DATE_ENT_OLDER_EXP")
            Dim sEntIfEarly As Integer = Session("DATE_ENT_GREATER_EXP")

            Select Case li_CheckDate

                ' An entry dated today needs no age check.
                Case Is = 0

                Case Is > 0

                    If li_CheckDate > sEntIfMore Then
                        Dim msgE1 As String = "Your security settings restrict you from recording a expense entry "
                        msgE1 &= "that is more than " & sEntIfMore & " days old."
                        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Me.Page.Title & "','" & msgE1 & "'); </script>")
                        Return False
                    End If

                Case Is < 0

                    If (li_CheckDate * -1) > sEntIfEarly Then

                        Dim msgE2 As String
                        msgE2 = "Your security settings restrict you from recording a expense entry "
                        msgE2 &= "that is more than " & sEntIfEarly & " days in advance."
                        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Me.Page.Title & "','" & msgE2 & "'); </script>")
                        Return False
                    End If

            End Select

        End If

        ' Initialize Employee and Project ID.
        ls_Employee = ""
        ls_Project = ""
        ' Indexes 0 and 2 read the employee from txtEmpProj and the project from txtEmpProj2;
        ' index 1 reverses them. Any other index leaves both empty, and the check just below then
        ' returns False without an alert.
        If Me.cmbViewBy.SelectedIndex = 0 Or Me.cmbViewBy.SelectedIndex = 2 Then
            ls_Employee = Me.txtEmpProj.Text
            ls_Project = Me.txtEmpProj2.Text
        ElseIf Me.cmbViewBy.SelectedIndex = 1 Then
            ls_Employee = Me.txtEmpProj2.Text
            ls_Project = Me.txtEmpProj.Text
        End If


        ls_ExpenseTemp = ""
        ls_ExpenseTemp = Me.txtExpense.Text

        If ls_Employee = "" Or ls_Project = "" Or ls_ExpenseTemp = "" Then
            Return False
        End If


        ' Get billable flag set by the expense, employee, and project.
        ' default the expense to not billable

        If Session("giELAccesBillCol") = False Then
            ' The starting value is the expense's ExpBillable. The employee control lookup
            ' replaces it unless the session says to skip employee control. In that case the
            ' project control lookup is used, but only when the project's ProjectControlOff is not
            ' "-1". Any exception in this chain makes the entry billable (-1), and the checkbox is
            ' then synced to the result.
            Try

                li_BillFlag = gf_ExecuteQueryScalar("SELECT ExpBillable FROM Expense WHERE ExpID = '" & fs_SqlText(ls_ExpenseTemp) & "';", CType(Session("CnGlobal"), OleDb.OleDbConnection))

                Dim ls_project_controlID As String
                Dim ls_Project_will_Use_ProjectControl As String

                ls_project_controlID = ""

                ls_Project_will_Use_ProjectControl = gf_ExecuteQueryScalar("SELECT ProjectControlOff FROM Project WHERE ProjectID = '" & fs_SqlText(ls_Project) & "';", CType(Session("CnGlobal"), OleDb.OleDbConnection))

                'check to see if the employee control is flipped on
                If Session("giTE_SkipEmployeeControl") = False Then

                    'employee control
                    ls_project_controlID = mdlTimeExpense.gf_GetControlBillableFlag("EMPLOYEECONTROL", ls_Employee, ls_ExpenseTemp, 3)

                Else 'Employee control is turned off
                    If ls_Project_will_Use_ProjectControl <> "-1" Then 'project not tuned off employee control
                        'project control

                        ls_project_controlID = mdlTimeExpense.gf_GetControlBillableFlag("PROJECTCONTROL", ls_Project, ls_ExpenseTemp, 3)

                    End If
                End If

                ' An empty string from the control lookup means it had no answer, so only a
                ' non-empty result replaces the expense default; it is converted implicitly to
                ' Int16.
                If ls_project_controlID <> "" Then
                    li_BillFlag = ls_project_controlID
                End If

            Catch ex As Exception
                li_BillFlag = -1
            End Try

            chkBillable.Checked = If(li_BillFlag = 0, False, True)
        Else
            ' When the user may edit the billable column, the checkbox decides. Only the checked
            ' case is written here; unchecked leaves the initial 0.
            If chkBillable.Checked = True Then
                li_BillFlag = -1
            End If
        End If

        ' An editable description is trimmed, cut to its first 100 characters and cleaned with
        ' gf_CleanString. Otherwise the expense's ExpDescription is used, with single quotes
        ' doubled because it is later placed directly inside a quoted literal.
        If Session("gi_ELAllowDescriptionEdit") = True Then
            ls_ExpLogDescription = Me.txtELDescription.Text.Trim()

            If ls_ExpLogDescription.Length > 100 Then
                ls_ExpLogDescription = ls_ExpLogDescription.Substring(0, 100)
            End If

            ls_ExpLogDescription = gf_CleanString(ls_ExpLogDescription)
        Else
            ls_Cmd = "SELECT ExpDescription FROM Expense WHERE ExpID = '" & fs_SqlText(ls_ExpenseTemp) & "';"
            ls_ExpLogDescription = fs_SqlText(gf_ExecuteQueryScalar(ls_Cmd, CType(Session("CnGlobal"), OleDb.OleDbConnection)))
        End If

        ' The hidden hdnActualUnits value takes precedence over the visible txtUnits box when set.
        ' A blank result is stored as one unit.
        If hdnActualUnits.Value.Trim = "" Then
            ls_UnitsSQL = txtUnits.Text.Trim
        Else
            ls_UnitsSQL = hdnActualUnits.Value.Trim
        End If

        If ls_UnitsSQL = "" Then
            ls_UnitsSQL = "1"
        End If

        ld_UnitsSQL = gf_ConvertUSNumToGlobalDecimal(ls_UnitsSQL)


        If Not gf_IsProjectExists(ls_Project.Trim) Then
            Alert.Show("Project ID does not exists", , , , Me.Page.Title)
            Return False
        End If


        ' A False result from ff_CheckBudgetedEmpsOnly blocks the entry. The message is built from
        ' the project, employee and budget custom labels held in session.
        If Not ff_CheckBudgetedEmpsOnly(ls_Project, ls_Employee) Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "BudgetMessage", "<script language=Javascript>BRINOMEXShowModalAlert('" & Me.Page.Title & "','You are not allowed to record expense(s) against this " & Session("gs_Project_CusLabels_0") & ". REASON: The " & Session("gs_Project_CusLabels_0") & " has a " & Session("Budget_CustomLabel") & " associated to it. Also, the " & Session("gs_Project_CusLabels_0") & " settings have been restricted to expense entry to those " & Session("gs_Employee_CusLabels_0") & " who are listed in the budget. Your " & Session("gs_Employee_CusLabels_0") & " id is not a part of that budget and therfore is restricted.') </script>")
            Return False
        End If

        ' When the ALLOW_ENTRY_ON_AND_AFTER_PSD view-state flag is set, a True result from
        ' gf_AllowTimeExpAfterProjectStartDate for this project and date is what refuses the save.
        If Me.ViewState("ALLOW_ENTRY_ON_AND_AFTER_PSD") = True Then

            If gf_AllowTimeExpAfterProjectStartDate(ls_Project, ls_EntryDate) Then

                Alert.Show("Your settings prevent you from entering a date before " & Session("gs_Project_CusLabels_0") & " start date.", "alert", False, "MID", "Information")
                Return False

            End If

        End If

        ' gp_ControlHoursUnits fills the ByRef arguments ld_UnitsRegAssigned,
        ' ld_UnitsRegAssignedSQL and lb_CheckWarnMsgUnits, with the current ELID and date passed
        ' along. The check below treats them as units already counted, the unit limit, and whether
        ' to test at all.
        ld_UnitsRegAssigned = 0
        ld_UnitsEntered = Convert.ToDouble(ld_UnitsSQL)
        ld_UnitsRegAssignedSQL = 0

        gp_ControlHoursUnits(ls_Project, ls_Employee, ls_ExpenseTemp, -1, ld_UnitsRegAssigned, ld_UnitsRegAssignedSQL, lb_CheckWarnMsgUnits, ls_ELID, ls_EntryDate)

        If lb_CheckWarnMsgUnits = True Then
            If ld_UnitsRegAssignedSQL > 0 Then

                ' Over-limit test: limit minus (counted + entered) below zero. Example: limit 100,
                ' counted 95, entered 10 gives 100 - 105 = -5, so the message reports an excess of
                ' 5 units. The save is refused only when the project's StopatCtrlExp is "-1";
                ' otherwise the overrun passes without a message. A limit of 0 skips the test.
                If (ld_UnitsRegAssignedSQL - (ld_UnitsRegAssigned + ld_UnitsEntered)) < 0 Then

                    Dim ls_nonEditable As String = ""
                    ls_nonEditable = gf_ExecuteQueryScalar("SELECT StopatCtrlExp FROM Project WHERE ProjectID = '" & fs_SqlText(ls_Project) & "';", CType(Session("cnGlobal"), OleDb.OleDbConnection))

                    If ls_nonEditable = "-1" Then

                        Dim msgEL As String = "By recording this expense you have exceeded the assigned " & ld_UnitsRegAssignedSQL.ToString() & " units "

                        msgEL &= "by " & ld_UnitsRegAssigned + ld_UnitsEntered - ld_UnitsRegAssignedSQL & " units.\n"

                        msgEL += "The settings for this " & Session("gs_Project_CusLabels_0") & " prevent you from recording expenses beyond the "

                        msgEL &= "assigned units. Please contact your supervisor.\n"

                        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> alert('" & msgEL & "'); </script>")

                        Return False

                    End If

                End If
            End If
        End If


        ' Apply the Auto approval option of project and employee if the entry is new and 
        ' Blank out the approved by if not approved

        If pIsExisting = False Then

            ' For new entries only, a non-zero project AutoApproveEL or employee
            ' AutoApproveExpense pre-approves the entry. Assigning True to the Int16 stores -1,
            ' the "yes" value used throughout. The lb_Added...Before flags remember the
            ' auto-approval so it can win over the permission resets applied further down.
            ls_Cmd = "SELECT AutoApproveEL FROM Project WHERE ProjectID = '" & fs_SqlText(ls_Project) & "';"

            If CDbl(gf_ExecuteQueryScalar(ls_Cmd, CType(Session("CnGlobal"), OleDb.OleDbConnection))) <> 0 Then
                li_Approved = True
                lb_AddedAPBefore = True
            End If

            ls_Cmd = "SELECT AutoApproveExpense FROM Employee WHERE EmployeeID = '" & fs_SqlText(ls_Employee) & "';"

            ' An empty employee setting is skipped. A non-numeric one makes Integer.Parse throw
            ' out of the method.
            ls_EmpAutoApproveExpense = gf_ExecuteQueryScalar(ls_Cmd, CType(Session("CnGlobal"), OleDb.OleDbConnection))

            If Not ls_EmpAutoApproveExpense.Trim = "" Then

                If Not Integer.Parse(ls_EmpAutoApproveExpense.Trim) = 0 Then
                    li_Approved = True
                    lb_AddedEMPAPBefore = True
                End If

            End If
        End If

        ' For an existing entry, approval depends on whether gf_TEELLinkedToAP reports a link for
        ' this ELID. Unlinked entries take the checkbox: CInt(True) is -1 and False is 0. Linked
        ' entries keep their stored ELPosted when the user may not post, or is editing their own
        ' entries without self-approval rights; an empty stored value leaves 0. Otherwise a
        ' non-empty hdnELLinkedToAPApproveStatus supplies the value, and the checkbox is synced
        ' afterwards.
        If pIsExisting Then

            li_ELPosted = 0
            li_Posted = 0

            Dim ELID As String = ls_ELID.ToString().Trim()
            Dim TypeReimbString As String = ""

            lb_ELLinkedToAP = mdlTimeExpense.gf_TEELLinkedToAP(ELID, TypeReimbString)

            If lb_ELLinkedToAP = False Then
                li_Posted = CInt(Me.chkApproved.Checked)
                li_Approved = li_Posted
            Else
                If Session("giELAllowPost") = False Or (Session("gs_UserID").ToUpper() = ls_Employee.ToUpper() And Session("gi_ELAllowApproveMyExpenseEntries") = False) Then
                    If Session("gs_DataProvider") = "SQL" Then
                        ' Two GUID literal styles appear throughout: the "SQL" provider gets
                        ' '{guid}' in quotes, any other provider the {guid {...}} escape. These
                        ' reads test for "SQL", while the write statements further down test for
                        ' "JET".
                        ls_sqlAP = "SELECT ELPosted FROM ExpenseLog WHERE ELID = '{" & fs_SqlGuid(ls_ELID) & "}';"
                    Else
                        ls_sqlAP = "SELECT ELPosted FROM ExpenseLog WHERE ELID = {guid {" & fs_SqlGuid(ls_ELID) & "}};"
                    End If
                    ls_TempField = gf_ExecuteQueryScalar(ls_sqlAP, CType(Session("CnGlobal"), OleDb.OleDbConnection))
                    If ls_TempField <> "" Then li_Approved = CInt(ls_TempField)
                ElseIf Not hdnELLinkedToAPApproveStatus.Value = "" Then
                    li_Approved = CInt(hdnELLinkedToAPApproveStatus.Value)
                End If
                chkApproved.Checked = If(li_Approved = 0, False, True)
            End If

            ' This block is the negation of the earlier permission condition, so it runs only for
            ' users who may post and are not blocked from approving their own entries. The stored
            ' ELPosted is read for comparison with the checkbox value; a failed read counts as 0.
            If Not (Session("giELAllowPost") = False Or (Session("gs_UserID").ToUpper() = ls_Employee.ToUpper() And Session("gi_ELAllowApproveMyExpenseEntries") = False)) Then

                ls_UpdateQueryforGuid = "SELECT ELPosted FROM ExpenseLog WHERE "

                If Session("gs_DataProvider") = "SQL" Then
                    ls_UpdateQueryforGuid &= " ELID = '{" & fs_SqlGuid(ls_ELID) & "}';"
                Else
                    ls_UpdateQueryforGuid &= " ELID = {guid {" & fs_SqlGuid(ls_ELID) & "}};"
                End If

                Try

                    li_ELPosted = gf_ExecuteQueryScalar(ls_UpdateQueryforGuid, CType(Session("CnGlobal"), OleDb.OleDbConnection))

                Catch ex As Exception
                    li_ELPosted = 0
                End Try


                'Validate Approval Status of Employee.
                If li_ELPosted <> li_Posted AndAlso lb_ELLinkedToAP = False Then

                    ' For unlinked entries whose approval changed, ApprovalStatus follows it: not
                    ' approved gives 0, approved gives 2. Otherwise, including every AP-linked
                    ' entry, the stored ApprovalStatus is kept, and an empty read leaves 0. When
                    ' the outer block is skipped for users without posting rights, ApprovalStatus
                    ' stays at its initial 0.
                    If li_Posted = 0 Then
                        li_Approved = 0
                        li_ApprovalStatus = 0
                    End If
                    If li_Posted = -1 Then
                        li_Approved = -1
                        li_ApprovalStatus = 2
                    End If

                Else


                    ls_sqlAP = ""

                    If Session("gs_DataProvider") = "SQL" Then
                        ls_sqlAP = "SELECT ApprovalStatus FROM ExpenseLog WHERE ELID = '{" & fs_SqlGuid(ls_ELID) & "}';"
                    Else
                        ls_sqlAP = "SELECT ApprovalStatus FROM ExpenseLog WHERE ELID = {guid {" & fs_SqlGuid(ls_ELID) & "}};"
                    End If

                    ls_ELLinkedEmpAPApproveStatus = gf_ExecuteQueryScalar(ls_sqlAP, CType(Session("cnGlobal"), OleDb.OleDbConnection))

                    If ls_ELLinkedEmpAPApproveStatus <> "" Then
                        li_ApprovalStatus = CInt(ls_ELLinkedEmpAPApproveStatus)
                    End If

                End If


            End If

        Else

            ' New Expense entry
            ' Validate the Approved Yes/No.

            If li_Approved = 0 Then
                ' A new entry starts from the checkbox unless auto-approval already set -1. The
                ' two permission checks then force it to not approved. Last, an auto-approval from
                ' project or employee forces it approved again, so auto-approval overrides both
                ' restrictions. Example: a user without posting rights on a project with
                ' AutoApproveEL set still saves ELPosted -1 with ApprovalStatus 2.
                If chkApproved.Checked Then
                    li_Approved = -1
                    li_ApprovalStatus = 2
                Else
                    li_Approved = 0
                    li_ApprovalStatus = 0
                End If
            Else
                li_Approved = -1
                li_ApprovalStatus = 2
            End If

            'Validate Approval Status of Employee.
            If Session("giELAllowPost") = False Then
                li_Approved = 0
                li_ApprovalStatus = 0
            End If

            If (Session("gs_UserID").ToUpper() = ls_Employee.ToUpper() And Session("gi_ELAllowApproveMyExpenseEntries") = False) Then
                li_Approved = 0
                li_ApprovalStatus = 0
            End If

            If lb_AddedAPBefore Or lb_AddedEMPAPBefore Then

                li_Approved = -1
                li_ApprovalStatus = 2
            End If

        End If

        'if expense is not reimbursable and reimbursable is off then pull the reimbursable setting from the expense table and disregard the checkbox
        If chkReimb.Enabled = False Then
            ' ls_EmpCurrency is only a scratch holder for scalar results, here and further down.
            ' An empty Reimbursable value means not reimbursable.
            ls_Cmd = "SELECT Reimbursable FROM Expense WHERE ExpID = '" & fs_SqlText(ls_ExpenseTemp) & "';"
            ls_EmpCurrency = gf_ExecuteQueryScalar(ls_Cmd, CType(Session("cnGlobal"), OleDb.OleDbConnection))

            If ls_EmpCurrency <> "" Then
                li_ReimFlag = ls_EmpCurrency
            Else
                li_ReimFlag = 0
            End If

        Else
            ' CShort(True) is -1, so the checkbox maps onto the same -1/0 convention as the other
            ' flags.
            li_ReimFlag = CShort(chkReimb.Checked)
        End If

        ' Paid implies reimbursable: a ticked Paid box sets both flags to -1, whatever was derived
        ' above.
        If chkPaid.Checked Then
            li_PaidFlag = -1
            li_ReimFlag = -1
        End If

        ' Only approved entries record an approver, the current user ID upper-cased. An empty
        ' value leaves ApprovedBy out of both statements, so an update keeps the stored approver.
        If li_Approved = -1 Then ' Get the user name only if approved.
            ls_1stApprID = UCase(Session("gs_UserID"))
        End If

        ld_tempELTax1 = 0
        ld_tempELTax2 = 0
        ld_tempELTax3 = 0

        ' The project's NoTax setting only changes how blank tax boxes are handled. For a NoTax
        ' project on a new entry, a blank box stays blank and counts as 0; in every other case a
        ' blank box is rewritten to "0". A value that fails conversion is swallowed by the Catch,
        ' leaving that tax at the 0 set just above.
        Dim ls_NoTax As String = gf_ExecuteQueryScalar("SELECT NoTax FROM Project WHERE ProjectID='" & fs_SqlText(ls_Project) & "';", CType(Session("cnGlobal"), OleDb.OleDbConnection))


        Try

            If ls_NoTax <> "-1" OrElse pIsExisting Then
                If txtELTax1.Text.Trim() = "" Then
                    txtELTax1.Text = "0"
                    ld_tempELTax1 = 0
                Else
                    ld_tempELTax1 = CDec(gf_ConvertUSNumToGlobalDecimal(txtELTax1.Text))
                End If
            Else
                ld_tempELTax1 = IIf(txtELTax1.Text.Trim() = "", 0, CDec(gf_ConvertUSNumToGlobalDecimal(txtELTax1.Text)))
            End If

        Catch ex1 As Exception

        End Try


        Try

            If ls_NoTax <> "-1" OrElse pIsExisting Then
                If txtELTax2.Text.Trim() = "" Then
                    txtELTax2.Text = "0"
                    ld_tempELTax2 = 0
                Else
                    ld_tempELTax2 = CDec(gf_ConvertUSNumToGlobalDecimal(txtELTax2.Text))
                End If
            Else
                ld_tempELTax2 = IIf(txtELTax2.Text.Trim() = "", 0, CDec(gf_ConvertUSNumToGlobalDecimal(txtELTax2.Text)))
            End If

        Catch ex2 As Exception

        End Try

        Try

            If ls_NoTax <> "-1" OrElse pIsExisting Then
                If txtELTax3.Text.Trim() = "" Then
                    txtELTax3.Text = "0"
                    ld_tempELTax3 = 0
                Else
                    ld_tempELTax3 = CDec(gf_ConvertUSNumToGlobalDecimal(txtELTax3.Text))
                End If
            Else
                ld_tempELTax3 = IIf(txtELTax3.Text.Trim() = "", 0, CDec(gf_ConvertUSNumToGlobalDecimal(txtELTax3.Text)))
            End If

        Catch ex3 As Exception

        End Try

        ' ELTaxFlag is "-1" when any of the three rates is non-zero. Example: rates 0, 5, 0 give
        ' "-1"; all zero give "0".
        If ld_tempELTax1 = 0 And ld_tempELTax2 = 0 And ld_tempELTax3 = 0 Then
            ls_TaxFlagValue = "0"
        Else
            ls_TaxFlagValue = "-1"
        End If

        ' Markup prefers the hidden hdnActualMU value over the visible box and goes through the
        ' same number conversion. A failed implicit conversion to decimal in the Try below is
        ' ignored, leaving ld_markupSQL at 0.
        If hdnActualMU.Value.Trim = "" Then
            ls_MUSql = txtMU.Text.Trim
        Else
            ls_MUSql = hdnActualMU.Value.Trim
        End If

        ls_MUSql = gf_ConvertUSNumToGlobalDecimal(ls_MUSql.Trim)

        Try

            ld_tempMarkUp = ls_MUSql
            ld_markupSQL = ld_tempMarkUp

        Catch

        End Try


        ' Validate Empty Markup (defaults to 0 from sql table) and assign to textbox.
        Try
            ' A blank markup becomes "0" in the string and in both boxes. If it differs from
            ' Session("PreviousMarkUP"), the visible box is authoritative. Otherwise a blank box
            ' falls back to the expense's ExpMarkup, with empty meaning 0. Only OverflowException
            ' is caught: it sets lb_Blank and queues a message, and the method carries on.
            If ls_MUSql = "" Then
                ls_MUSql = "0"
                txtMU.Text = "0"
                hdnActualMU.Value = "0"
            End If
            If Session("PreviousMarkUP") IsNot Nothing AndAlso Session("PreviousMarkUP") <> ls_MUSql Then

                ld_tempMarkUp = CDec(gf_ConvertUSNumToGlobalDecimal(txtMU.Text.Trim))
                ld_markupSQL = ld_tempMarkUp

            Else


                If txtMU.Text.Trim = "" Then
                    ls_Cmd = "SELECT ExpMarkup FROM Expense WHERE ExpID = '" & fs_SqlText(ls_ExpenseTemp) & "';"
                    ls_EmpCurrency = gf_ExecuteQueryScalar(ls_Cmd, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                    If ls_EmpCurrency = "" Then
                        ls_EmpCurrency = "0"
                    End If
                    ls_MUSql = ls_EmpCurrency
                    ld_tempMarkUp = CDec(ls_MUSql)
                    ld_markupSQL = ld_tempMarkUp

                Else

                    ld_tempMarkUp = CDec(ls_MUSql)
                    ld_markupSQL = ld_tempMarkUp

                End If


            End If
        Catch ex As System.OverflowException
            lb_Blank = True
            ls_Error &= "Value is too large for Mark Up field." & vbCrLf
        End Try

        ' A non-empty FSExpID means the project uses a fee schedule, which supplies cost, markup,
        ' taxes and reimbursable from its best matching row. Without one, the cost comes from the
        ' form or the Expense table.
        ls_ProjFSExpID = String.Empty
        ' check to see if this expense is mapped through the FS Table
        ls_ProjFSExpID = gf_ExecuteQueryScalar("SELECT FSExpID FROM Project WHERE ProjectID='" & fs_SqlText(ls_Project) & "';", CType(Session("cnGlobal"), OleDb.OleDbConnection))


        ls_ContractCheckMsg = String.Empty
        ls_CostRate = ""
        ' The cost string prefers hdnActualForeignCost over txtCost. It is the same hidden field
        ' read later as the foreign cost.
        If hdnActualForeignCost.Value.Trim = "" Then
            ls_CostRate = txtCost.Text.Trim
        Else
            ls_CostRate = hdnActualForeignCost.Value.Trim()
        End If

        ' The query matches rows of this schedule where the expense matches directly or through
        ' its expense group, and the employee directly or through an employee group. Ordering by
        ' PriorityNumber ascending means only the first row read, the lowest priority number, is
        ' used.
        If ls_ProjFSExpID <> "" Then

            ' check to see if there is a unique expense cost assigned to the employee or one of their groups
            'Check Employee Priority 1


            ls_Cmd = "SELECT fsd.FSExpID, fsd.ExpID, fsd.ExpCost, fsd.Amount, fsd.FSExpMarkup, fsd.Reimbursable, "
            ls_Cmd &= "fsd.EmployeeID, fsd.Tax1_Rate, fsd.Tax2_Rate, fsd.Tax3_Rate, fsd.EGID, fsd.XGID,fsd.Classification,"
            ls_Cmd &= "ExpenseGroupDetail.ExpID , EmployeeGroupDetail.EmployeeID "
            ls_Cmd &= " FROM Employee RIGHT JOIN (((FeeScheduleDetailExp AS fsd LEFT JOIN ExpenseGroupDetail "
            ls_Cmd &= "ON fsd.XGID = ExpenseGroupDetail.XGID) LEFT JOIN EmployeeGroupDetail ON "
            ls_Cmd &= "fsd.EGID = EmployeeGroupDetail.EGID) LEFT JOIN Employee AS Employee_1 ON "
            ls_Cmd &= "fsd.EmployeeID = Employee_1.EmployeeID) ON "
            ls_Cmd &= "Employee.EmployeeID = EmployeeGroupDetail.EmployeeID "
            ls_Cmd &= " WHERE ((FSExpID = '" & fs_SqlText(ls_ProjFSExpID) & "') "
            ls_Cmd &= " AND ((fsd.ExpID = '" & fs_SqlText(Trim(ls_ExpenseTemp)) & "' OR "
            ls_Cmd &= "ExpenseGroupDetail.ExpID = '" & fs_SqlText(Trim(ls_ExpenseTemp)) & "') AND "
            ls_Cmd &= "(fsd.EmployeeID = '" & fs_SqlText(Trim(ls_Employee)) & "' OR "
            ls_Cmd &= "EmployeeGroupDetail.EmployeeID = '" & fs_SqlText(Trim(ls_Employee)) & "'))) ORDER BY PriorityNumber ASC;"

            ' Any reader left from earlier is closed before reuse; the Finally below closes this
            ' one on every path out of the Try.
            gp_CloseReader(ldr_EntryDetails)
            ldr_EntryDetails = gf_ExecuteReader(ls_Cmd, CType(Session("CnGlobal"), OleDb.OleDbConnection))


            Dim lb_ByPassRaw As Boolean
            lb_ByPassRaw = False

            Try


            ' lb_ByPassRaw records that a fee-schedule row applied, which skips the plain-cost
            ' fallback after the Try.
            If ldr_EntryDetails.Read() Then
                lb_ByPassRaw = True

                ' if viewing an exisitng entry, check to be sure the cost has not changed

                If pIsExisting Then

                    ' For an existing entry, a blank or "0" cost box keeps the cost at zero.
                    ' Otherwise a blank or zero cost string is replaced by a non-zero schedule
                    ' ExpCost, and the final string, if non-zero, becomes the cost. A new entry
                    ' takes the schedule ExpCost when present; otherwise it takes the Expense
                    ' table rate, which is also kept in ld_CostRateRaw.
                    If txtCost.Text.Trim() = "" Or txtCost.Text = "0" Then
                        ld_tempELCost = 0
                        txtCost.Text = "0"
                    Else
                        If Not IsDBNull(ldr_EntryDetails("ExpCost")) Then
                            If ls_CostRate.Trim() = "" Or ls_CostRate.Trim() = "0" Then

                                If ldr_EntryDetails("ExpCost") & "" <> "" AndAlso CDec(ldr_EntryDetails("ExpCost")) <> 0 Then
                                    ls_CostRate = CStr(ldr_EntryDetails("ExpCost") & "")
                                End If
                            End If
                        End If
                        If Not ls_CostRate.Trim() = "" And Not ls_CostRate.Trim() = "0" Then
                            ld_tempELCost = gf_ConvertUSNumToGlobalDecimal(ls_CostRate.Trim())
                        End If
                    End If

                ElseIf Not IsDBNull(ldr_EntryDetails("ExpCost")) Then
                    If ldr_EntryDetails("ExpCost") & "" <> "" Then
                        ld_tempELCost = ldr_EntryDetails("ExpCost") & ""
                    End If
                Else
                    ld_tempELCost = CDec(ff_GetRatesFromExpenseTable(ls_ExpenseTemp))
                    ld_CostRateRaw = ld_tempELCost
                End If

                ' When expense or employee differ from Session("PreviousExpID") or
                ' Session("PreviousEmpID"), the schedule cost replaces what was derived above. A
                ' null schedule cost falls back to ld_CostRateRaw, which is non-zero only when the
                ' Expense table rate was loaded. IIf evaluates both arguments, so the column is
                ' read on either outcome.
                If Session("PreviousExpID") <> ls_ExpenseTemp Then

                    ld_tempELCost = IIf(IsDBNull(ldr_EntryDetails("ExpCost")), ld_CostRateRaw, ldr_EntryDetails("ExpCost"))

                End If

                If Session("PreviousEmpID") <> ls_Employee Then

                    ld_tempELCost = IIf(IsDBNull(ldr_EntryDetails("ExpCost")), ld_CostRateRaw, ldr_EntryDetails("ExpCost"))

                End If

                If txtCost.Text.Trim = "" Then
                    txtCost.Text = CStr(0)
                End If

                ' A zero cost falls back to the box, and for new entries any positive box value
                ' wins outright. Example: new entry with schedule cost 50 and box 60 gives 60;
                ' with box 0 it keeps 50.
                If ld_tempELCost = 0 Then
                    ld_tempELCost = CDec(txtCost.Text)
                End If

                If pIsExisting = False And CDbl(txtCost.Text) > 0 Then
                    ld_tempELCost = txtCost.Text.Trim()
                End If

                ' if viewing an exisiting entry, check to be sure the mark up has not changed
                If pIsExisting Then

                    ' Markup follows the cost pattern. For existing entries, a blank or "0" box
                    ' forces 0; otherwise the box is used when the markup string is non-empty. New
                    ' entries take FSExpMarkup when present. A changed expense or employee takes
                    ' the schedule value, or ld_markupSQL when it is null.
                    If txtMU.Text.Trim() = "" Or txtMU.Text = "0" Then
                        ld_tempMarkUp = 0
                        txtMU.Text = "0"
                    ElseIf Not ls_MUSql = "" And Not ls_MUSql = "0" Then
                        ld_tempMarkUp = CDec(gf_ConvertUSNumToGlobalDecimal(txtMU.Text.Trim()))
                    End If

                ElseIf Not IsDBNull(ldr_EntryDetails("FSExpMarkup")) AndAlso ldr_EntryDetails("FSExpMarkup") & "" <> "" Then
                    ld_tempMarkUp = ldr_EntryDetails("FSExpMarkup") & ""
                End If

                If Session("PreviousExpID") <> ls_ExpenseTemp Then

                    ld_tempMarkUp = IIf(IsDBNull(ldr_EntryDetails("FSExpMarkup")), ld_markupSQL, ldr_EntryDetails("FSExpMarkup"))

                End If

                If Session("PreviousEmpID") <> ls_Employee Then

                    ld_tempMarkUp = IIf(IsDBNull(ldr_EntryDetails("FSExpMarkup")), ld_markupSQL, ldr_EntryDetails("FSExpMarkup"))

                End If

                If txtMU.Text.Trim = "" Then
                    txtMU.Text = CStr(0)
                End If


                ' For a new entry with no remembered markup in session, the box wins only when it
                ' differs from the Expense table's ExpMarkup. Example: ExpMarkup 10 and box 15
                ' give 15 even if the schedule said 12; box 10 keeps the schedule value.
                If Session("PreviousMarkUP") Is Nothing AndAlso pIsExisting = False Then
                    ls_MarkUpRate = gf_ExecuteQueryScalar("SELECT ExpMarkup FROM Expense WHERE ExpID = '" & fs_SqlText(ls_ExpenseTemp) & "';", CType(Session("cnGlobal"), OleDb.OleDbConnection))
                    If ls_MarkUpRate = "" Then
                        ls_MarkUpRate = "0"
                    End If
                    If CDbl(ls_MarkUpRate) <> CDec(gf_ConvertUSNumToGlobalDecimal(txtMU.Text.Trim)) Then
                        ld_tempMarkUp = CDec(gf_ConvertUSNumToGlobalDecimal(txtMU.Text.Trim))
                    End If
                End If


                ' Schedule tax rates apply only when the project's NoTax is not "-1". For existing
                ' entries, a blank or "0" box forces that rate to 0. New entries take the schedule
                ' rate when present, and any positive box value then replaces it, mirroring the
                ' cost rule. Tax2 and Tax3 also fall back to their raw values, which are 0 in this
                ' method, when expense or employee changed and the schedule column is null.
                If ls_NoTax <> "-1" Then

                    If pIsExisting Then
                        If txtELTax1.Text.Trim() = "" Or txtELTax1.Text = "0" Then
                            ld_tempELTax1 = 0
                        ElseIf Not ls_Tax1 = "" And Not ls_Tax1 = "0" Then
                            ld_tempELTax1 = CDec(txtELTax1.Text)
                        End If
                    ElseIf Not IsDBNull(ldr_EntryDetails("Tax1_Rate")) AndAlso ldr_EntryDetails("Tax1_Rate") & "" <> "" Then
                        ld_tempELTax1 = ldr_EntryDetails("Tax1_Rate") & ""
                    End If

                    If txtELTax1.Text.Trim = "" Then
                        txtELTax1.Text = CStr(0)
                    End If

                    If pIsExisting = False And CDbl(txtELTax1.Text) > 0 Then
                        ld_tempELTax1 = txtELTax1.Text.Trim
                    End If

                    If pIsExisting Then
                        If txtELTax2.Text.Trim() = "" Or txtELTax2.Text = "0" Then
                            ld_tempELTax2 = 0
                        ElseIf Not ls_Tax1 = "" And Not ls_Tax1 = "0" Then
                            ld_tempELTax2 = CDec(txtELTax2.Text)
                        End If
                    ElseIf Not IsDBNull(ldr_EntryDetails("Tax2_Rate")) AndAlso ldr_EntryDetails("Tax2_Rate") & "" <> "" Then
                        ld_tempELTax2 = ldr_EntryDetails("Tax2_Rate") & ""
                    End If

                    If Session("PreviousExpID") <> ls_ExpenseTemp Then

                        ld_tempELTax2 = IIf(IsDBNull(ldr_EntryDetails("Tax2_Rate")), ld_tempELTax2Raw, ldr_EntryDetails("Tax2_Rate"))

                    End If

                    If Session("PreviousEmpID") <> ls_Employee Then

                        ld_tempELTax2 = IIf(IsDBNull(ldr_EntryDetails("Tax2_Rate")), ld_tempELTax2Raw, ldr_EntryDetails("Tax2_Rate"))

                    End If

                    If txtELTax2.Text.Trim = "" Then
                        txtELTax2.Text = CStr(0)
                    End If

                    If pIsExisting = False And CDbl(txtELTax2.Text) > 0 Then
                        ld_tempELTax2 = txtELTax2.Text.Trim
                    End If

                    If pIsExisting Then
                        If txtELTax3.Text.Trim() = "" Or txtELTax3.Text = "0" Then
                            ld_tempELTax3 = 0
                        ElseIf Not ls_Tax1 = "" And Not ls_Tax1 = "0" Then
                            ld_tempELTax3 = CDec(txtELTax3.Text)
                        End If
                    ElseIf Not IsDBNull(ldr_EntryDetails("Tax3_Rate")) AndAlso ldr_EntryDetails("Tax3_Rate") & "" <> "" Then
                        ld_tempELTax3 = ldr_EntryDetails("Tax3_Rate") & ""
                    End If

                    If Session("PreviousExpID") <> ls_ExpenseTemp Then

                        ld_tempELTax3 = IIf(IsDBNull(ldr_EntryDetails("Tax3_Rate")), ld_tempELTax3Raw, ldr_EntryDetails("Tax3_Rate"))

                    End If

                    If Session("PreviousEmpID") <> ls_Employee Then

                        ld_tempELTax3 = IIf(IsDBNull(ldr_EntryDetails("Tax3_Rate")), ld_tempELTax3Raw, ldr_EntryDetails("Tax3_Rate"))

                    End If

                    If txtELTax3.Text.Trim = "" Then
                        txtELTax3.Text = CStr(0)
                    End If

                    If pIsExisting = False And CDbl(txtELTax3.Text) > 0 Then
                        ld_tempELTax3 = txtELTax3.Text.Trim
                    End If

                End If

                ' A non-null schedule Reimbursable sets the flag for new entries, while existing
                ' entries keep the checkbox. A -1 result ticks chkPaid on the form but leaves
                ' li_PaidFlag as derived. Any other result clears both, overriding the earlier
                ' paid-implies-reimbursable rule for schedule entries.
                If Not IsDBNull(ldr_EntryDetails("Reimbursable")) AndAlso ldr_EntryDetails("Reimbursable") & "" <> "" Then

                    li_ReimFlag = ldr_EntryDetails("Reimbursable") & ""


                    'If the expense is viewing existing entries keep the reimbusable status
                    ' with the status from global setting .

                    If pIsExisting Then

                        If chkReimb.Checked Then
                            li_ReimFlag = -1

                        Else
                            li_ReimFlag = 0

                        End If

                    End If

                    If li_ReimFlag = -1 Then
                        chkPaid.Checked = True
                    Else
                        li_PaidFlag = 0
                        chkPaid.Checked = False
                    End If
                End If

                ' Within a schedule match, the billable flag comes straight from the checkbox.
                ' When the billable column is not user-editable, that checkbox was synced with the
                ' derived flag earlier.
                If chkBillable.Checked Then
                    li_BillFlag = -1
                Else
                    li_BillFlag = 0
                End If

            End If
            Finally
                gp_CloseReader(ldr_EntryDetails)
            End Try

            ' Without a schedule row, a blank or zero cost string means 0 on updates and the
            ' Expense table rate from ff_GetRatesFromExpenseTable on new entries. Anything else is
            ' converted as typed.
            If lb_ByPassRaw = False Then

                If ls_CostRate = "" Or ls_CostRate = "0" Then
                    ls_CostRate = "0"

                    If pIsExisting Then
                        ld_tempELCost = 0
                        ls_CostRate = "0"
                    Else

                        ld_tempELCost = CDec(ff_GetRatesFromExpenseTable(ls_ExpenseTemp))

                    End If

                Else
                    ld_tempELCost = gf_ConvertUSNumToGlobalDecimal(ls_CostRate)

                End If

                ' if viewing an exisiting entry, check to be sure the cost has not changed
                If pIsExisting Then

                    ' For updates, a cost that differs from Session("PreviousELCost") is re-read
                    ' from the cost string, with overflow reported through lb_Blank. An unchanged
                    ' cost with a different expense or employee reloads the expense rate and shows
                    ' it in txtCost.
                    If Session("PreviousELCost") <> ld_tempELCost Then

                        Try

                            ld_tempELCost = gf_ConvertUSNumToGlobalDecimal(ls_CostRate)

                        Catch ex As System.OverflowException
                            lb_Blank = True
                            ls_Error &= "Value is too large for Cost Rate field." & vbCrLf
                        End Try


                    ElseIf Session("PreviousExpID") <> ls_ExpenseTemp OrElse Session("PreviousEmpID") <> ls_Employee Then

                        ld_tempELCost = CDec(ff_GetRatesFromExpenseTable(ls_ExpenseTemp))
                        txtCost.Text = ld_tempELCost

                    End If

                End If

            End If


        Else

            ' No fee schedule applies. A zero or blank cost loads ExpCost from the Expense table,
            ' with empty meaning 0, and writes it back to txtCost so the default rate appears on
            ' the form.
            Session("OldExp") = ls_ExpenseTemp.ToString()

            'load up the default cost rate from the expense table
            If ls_CostRate = "" Then
                ls_CostRate = "0"
            End If
            If gf_ConvertUSNumToGlobalDecimal(ls_CostRate) = 0 Or ls_CostRate = "" Then
                'load rates from the expense table

                ls_CostRate = gf_ExecuteQueryScalar("SELECT ExpCost FROM Expense WHERE ExpID = '" & fs_SqlText(ls_ExpenseTemp) & "';", CType(Session("cnGlobal"), OleDb.OleDbConnection))
                If ls_CostRate = "" Then
                    ls_CostRate = "0"
                End If
                ld_tempELCost = CDec(gf_ConvertUSNumToGlobalDecimal(ls_CostRate))
                txtCost.Text = ld_tempELCost
            Else

                Try

                    If Session("OldExp") = txtExpense.Text Then
                        ld_tempELCost = gf_ConvertUSNumToGlobalDecimal(ls_CostRate)
                    Else

                        ls_CostRate = gf_ExecuteQueryScalar("SELECT ExpCost FROM Expense WHERE ExpID = '" & fs_SqlText(ls_ExpenseTemp) & "';", CType(Session("cnGlobal"), OleDb.OleDbConnection))

                        If ls_CostRate = "" Then
                            ls_CostRate = "0"
                        End If


                        ld_tempELCost = CDec(gf_ConvertUSNumToGlobalDecimal(ls_CostRate))

                        txtCost.Text = ld_tempELCost
                    End If

                Catch ex As System.OverflowException
                    lb_Blank = True
                    ls_Error &= "Value is too large for Cost Rate field." & vbCrLf
                End Try


            End If

        End If


        ' The purchase tax rate box is defaulted to 0 and normalised in place, because its text is
        ' reused in both cost formulas and in the SQL below.
        If txtELPurchaseTaxRate.Text = "" Then
            txtELPurchaseTaxRate.Text = CStr(0)
        End If

        txtELPurchaseTaxRate.Text = gf_ConvertUSNumToGlobalDecimal(txtELPurchaseTaxRate.Text.Trim())

        ' A billable flag is withdrawn for projects whose ProjectConType is marketing or overhead.
        ' The type is lower-cased first, so the comparison ignores case, and the checkbox is
        ' cleared to match.
        If li_BillFlag = -1 Then

            ' If project and employee agree the flag can be set, check the
            ' revenue category of the expense against that set on the expense
            ' screen. Only book to accounts receivable if the expense is
            ' set as a revenue type of expense.
            ls_Cmd = "SELECT ProjectConType FROM PROJECT WHERE ProjectID = '" & fs_SqlText(ls_Project) & "';"
            ls_EmpCurrency = gf_ExecuteQueryScalar(ls_Cmd, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            Dim ls_projectConType As String
            ls_projectConType = ls_EmpCurrency.ToLower


            If ls_projectConType = "marketing" OrElse ls_projectConType = "overhead" Then
                li_BillFlag = 0
                chkBillable.Checked = False
            End If

        End If

        ' From here on ls_MUSql is reused as the trimmed memo text; the markup value is already
        ' held in ld_tempMarkUp.
        ls_MUSql = ""
        lb_ELMemoHidden = True
        ls_ELMemo = ""
        ls_predefinedELMemo = ""
        ls_getMemo = ""

        ls_MUSql = txtELMemo.Text.Trim

        ' lb_ELMemoHidden False means a memo will be stored. A new entry stores the typed text.
        ' With nothing typed, it falls back to the expense's Exp_Memo, converted with CRTF2Text,
        ' cleaned and also shown in txtELMemo; an empty result stores no memo.
        If Not pIsExisting Then

            If ls_MUSql <> "" Then
                lb_ELMemoHidden = False
                ls_ELMemo = gf_CleanString(ls_MUSql)

            Else
                lb_ELMemoHidden = True
                ls_ELMemo = ""

                'predefined exp log memos
                ls_getMemo = "SELECT Exp_Memo FROM Expense WHERE ExpID = '" & fs_SqlText(ls_ExpenseTemp) & "';"
                ls_predefinedELMemo = gf_ExecuteQueryScalar(ls_getMemo, CType(Session("cnGlobal"), OleDb.OleDbConnection))

                If ls_predefinedELMemo <> "" Then

                    ls_ELMemo = mdlGProc.gf_CleanString(mdlGProc.CRTF2Text(ls_predefinedELMemo))
                    If ls_ELMemo <> "" Then

                        lb_ELMemoHidden = False

                        txtELMemo.Text = ls_ELMemo

                    End If

                End If


            End If
        Else
            ls_ELMemoHidden = Request.Form("Hidden1") & ""
            ls_ELMemoHidden = "True"
            If ls_ELMemoHidden = "True" Then

                ' For existing entries, an empty memo box takes the expense's predefined memo
                ' through the same conversion as new entries. Any typed text is cleaned and stored
                ' instead.
                ls_getMemo = "SELECT Exp_Memo FROM Expense WHERE ExpID = '" & fs_SqlText(ls_ExpenseTemp) & "';"
                ls_predefinedELMemo = gf_ExecuteQueryScalar(ls_getMemo, CType(Session("cnGlobal"), OleDb.OleDbConnection))

                If Not ls_predefinedELMemo = "" And ls_MUSql = "" Then

                    lb_ELMemoHidden = True
                    ls_ELMemo = ""
                    ls_ELMemo = mdlGProc.gf_CleanString(mdlGProc.CRTF2Text(ls_predefinedELMemo))

                    If ls_ELMemo <> "" Then

                        lb_ELMemoHidden = False

                        txtELMemo.Text = ls_ELMemo

                    End If
                Else

                    lb_ELMemoHidden = False
                    ls_ELMemo = gf_CleanString(ls_MUSql)


                End If

            Else

                If ls_MUSql <> "" Then
                    lb_ELMemoHidden = False
                    ls_ELMemo = gf_CleanString(ls_MUSql)

                Else
                    lb_ELMemoHidden = True
                    ls_ELMemo = ""

                End If

            End If
        End If

        'check to see if EL Memo is required
        li_memoRequired = gf_ExecuteQueryScalar("SELECT ELMemoRequired FROM Project WHERE ProjectID = '" & fs_SqlText(ls_Project) & "';", CType(Session("cnGlobal"), OleDb.OleDbConnection))

        ' A project with a non-zero ELMemoRequired refuses an entry whose final memo is empty,
        ' even after the predefined-memo fallback.
        If Not li_memoRequired = 0 And ls_ELMemo = "" And Not ls_SubConChecked = "P" Then

            Alert.Show("Expense Log Memo is required.", , , , Me.Page.Title)

            Return False

        End If

        ' lb_Blank collects non-fatal problems: a lost record pointer or an overflow in markup or
        ' cost. It only toggles txtMsg's display and never stops the save.
        If lb_Blank Then

            txtMsg.Style.Add("display", "block")

        Else

            txtMsg.Style.Add("display", "none")

        End If

        ' ************************************************************************
        ' Check and Validate Custom fields in Expense Log Screen.
        ' ************************************************************************

        ReDim ls_CSTM_Fields_Names(5)
        ' The six custom boxes are paired by index with the six type names kept in session, and
        ' fp_ValidateExpense_CustomFields checks them as a set. A failure returns False with focus
        ' on the first box. The session values are read with ToString, so a missing key throws.
        ReDim ls_CSTM_Fields(5)

        ls_CSTM_Fields(0) = Me.TxtCstm1
        ls_CSTM_Fields(1) = Me.TxtCstm2
        ls_CSTM_Fields(2) = Me.TxtCstm3
        ls_CSTM_Fields(3) = Me.TxtCstm4
        ls_CSTM_Fields(4) = Me.TxtCstm5
        ls_CSTM_Fields(5) = Me.TxtCstm6

        ls_CSTM_Fields_Names(0) = Session("Other1TypeExpens").ToString()
        ls_CSTM_Fields_Names(1) = Session("Other2TypeExpens").ToString()
        ls_CSTM_Fields_Names(2) = Session("Other3TypeExpens").ToString()
        ls_CSTM_Fields_Names(3) = Session("Other4TypeExpens").ToString()
        ls_CSTM_Fields_Names(4) = Session("Other5TypeExpens").ToString()
        ls_CSTM_Fields_Names(5) = Session("Other6TypeExpens").ToString()


        If Not fp_ValidateExpense_CustomFields(ls_CSTM_Fields, ls_CSTM_Fields_Names) Then

            TxtCstm1.Focus()
            Return False

        End If

        ' ************************************************************************
        ' Collect Custom field values in Expense Log Screen.
        ' ************************************************************************

        ls_Other1 = gf_CleanString(TxtCstm1.Text)
        ls_Other2 = gf_CleanString(TxtCstm2.Text)
        ls_Other3 = gf_CleanString(TxtCstm3.Text)
        ls_Other4 = gf_CleanString(TxtCstm4.Text)
        ls_Other5 = gf_CleanString(TxtCstm5.Text)
        ls_Other6 = gf_CleanString(TxtCstm6.Text)

        ' ************************************************************************
        ' Collect Classification in Expense Log Screen.
        ' ************************************************************************

        ls_ClassID_Select = gf_CleanString(txtClassification.Text)

        ' *************************************************************************
        ' Collect Income and Expense Account from Project Table.
        ' *************************************************************************

        ls_IncomeAccount = gf_ExecuteQueryScalar("Select IncomeAccountID FROM Project WHERE ProjectID='" & fs_SqlText(ls_Project) & "'", CType(Session("cnGlobal"), OleDb.OleDbConnection))

        ls_ExpenseAccount = gf_ExecuteQueryScalar("Select ExpenseAccountID FROM Project WHERE ProjectID='" & fs_SqlText(ls_Project) & "'", CType(Session("cnGlobal"), OleDb.OleDbConnection))


        ' Accounts default to the project's IncomeAccountID and ExpenseAccountID. A non-blank
        ' visible account box means the user chose one, and its ID comes from the matching hidden
        ' field. ClassID likewise comes from hdnClassID only when txtClass shows text.
        If Not String.IsNullOrWhiteSpace(txtIncomeAccount.Text) Then

            ls_IncomeAccount = hdnIncomeAccountID.Value

        End If

        If Not String.IsNullOrWhiteSpace(txtExpenseAccount.Text) Then

            ls_ExpenseAccount = hdnExpenseAccountID.Value

        End If


        If Not txtClass.Text = String.Empty Then
            ls_ClassID = hdnClassID.Value.Trim()
        Else
            ls_ClassID = ""
        End If


        ' A blank cost box zeroes the cost handed to the contract check below.
        If Me.txtCost.Text.Trim() = "" Then
            ld_tempELCost = 0
        End If

        ' The project's ExpPartofContract is read into Session("ExpPartofContract"), with "-1"
        ' meaning True. The extra-flag rules and the contract check below both read it.
        Session("ExpPartofContract") = False

        If ls_Project <> "" Then

            ls_Cmd = "SELECT ExpPartofContract FROM Project WHERE ProjectID='" & fs_SqlText(ls_Project) & "';"
            ls_TempField = CType(gf_ExecuteQueryScalar(ls_Cmd, CType(Session("CnGlobal"), OleDb.OleDbConnection)), String)

            If ls_TempField = "-1" Then
                Session("ExpPartofContract") = True
            Else
                Session("ExpPartofContract") = False
            End If

        End If


        If pIsExisting Then

            ' hdnChangeXtraFlag "true" marks a user toggle of the extra box. The toggle is
            ' honoured only for billable entries, and the marker is reset to "false" so the next
            ' save uses the automatic rules.
            If hdnChangeXtraFlag.Value = "true" Then
                If chkELXtra.Checked = True AndAlso li_BillFlag = -1 Then
                    li_XtraFlag = -1
                Else
                    li_XtraFlag = 0
                    chkELXtra.Checked = False
                End If
                hdnChangeXtraFlag.Value = "false"
            Else

                lb_ExpPartOfContract = CBool(Session("ExpPartofContract"))

                ' Automatic rule for updates. When the project changed since the last save
                ' (ViewState PrevProj, written at the end of this method) and the view is not
                ' index 1, an expense outside the contract becomes billable and extra, and one
                ' inside it is not extra. Otherwise a ticked extra box stays extra if the entry is
                ' billable, and a billable entry is extra exactly when expenses are not part of
                ' the contract.
                If cmbViewBy.SelectedIndex <> 1 AndAlso ViewState("PrevProj") <> txtEmpProj2.Text.Trim() Then
                    If Not lb_ExpPartOfContract Then
                        li_XtraFlag = -1
                        li_BillFlag = -1
                    Else
                        li_XtraFlag = 0
                    End If

                    chkBillable.Checked = If(li_BillFlag = 0, False, True)
                    chkELXtra.Checked = If(li_XtraFlag = 0, False, True)

                ElseIf chkELXtra.Checked = True AndAlso li_BillFlag = -1 Then
                    li_XtraFlag = -1
                ElseIf li_BillFlag = -1 Then
                    li_XtraFlag = If(lb_ExpPartOfContract = False, -1, 0)
                    chkELXtra.Checked = If(li_XtraFlag = 0, False, True)
                Else
                    li_XtraFlag = 0
                    chkELXtra.Checked = False
                End If
            End If

        Else


            ' For new entries outside the contract, billable implies extra; inside it, extra is
            ' always 0. Example: a contract-covered project with billable ticked saves ELBillable
            ' -1 and ELXtra 0.
            If Session("ExpPartofContract") = False Then
                If chkBillable.Checked Then
                    li_BillFlag = -1
                    li_XtraFlag = -1
                Else
                    li_XtraFlag = 0
                    chkELXtra.Checked = False
                    li_BillFlag = 0
                End If
            Else
                If chkBillable.Checked Then
                    li_BillFlag = -1
                    li_XtraFlag = 0
                    chkELXtra.Checked = False
                Else
                    li_XtraFlag = 0
                    chkELXtra.Checked = False
                    li_BillFlag = 0
                End If
            End If

        End If

        ' ff_ContractAmountSpentByCurrentEntry receives the values in a fixed order: cost, units,
        ' markup, three taxes, extra, billable. Its result goes to gf_CheckLockContractAmount
        ' along with Session("ELOriginalTotalAmount"). The cost passed here is still the value
        ' derived above, before the foreign-currency recomputation.
        Dim data(7) As Object
        data(0) = ld_tempELCost
        data(1) = ld_UnitsSQL
        data(2) = ld_tempMarkUp
        data(3) = ld_tempELTax1
        data(4) = ld_tempELTax2
        data(5) = ld_tempELTax3
        data(6) = li_XtraFlag
        data(7) = li_BillFlag

        ld_taxTotal = 0

        ld_taxTotal = ff_ContractAmountSpentByCurrentEntry(CType(Session("ExpPartofContract"), Boolean), data, False)

        If gf_CheckLockContractAmount(Session, ls_Project, CType(Session("CnGlobal"), OleDb.OleDbConnection), ld_taxTotal, Session("ELOriginalTotalAmount"), li_BillFlag, ls_ContractCheckMsg, ls_ProjFSExpID) Then
            ' After the alert, the session stop flags behind the refusal are cleared, so a later
            ' save is judged afresh.
            If Session("ELStopAtLimit") = True And Session("IsContractAmtOver") = True Then

                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> alert('" & ls_ContractCheckMsg & "'); </script>")
                Session("ELStopAtLimit") = False
                Session("IsContractAmtOver") = False
                Return False
            ElseIf Session("PreventEL") = True Then
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> alert('" & ls_ContractCheckMsg & "'); </script>")
                Session("PreventEL") = False
                Return False
            End If
        End If

        ' ***********************************************************************************
        ' CURRENCY CODE. STARTS HERE. Breaks Current Currency ID and appends it to CreditCard
        ' ***********************************************************************************

        Dim ls_ELCurrencyID As String
        Dim delimitedCurrItems() As Char
        ' ChrW(124) is the '|' character. The currency dropdown value is split on it, and the
        ' first segment is the currency ID.
        delimitedCurrItems = New Char() {Microsoft.VisualBasic.ChrW(124)}
        Dim ls_ELGuid As Guid

        ld_CurrencyMultiplier = 1

        ld_EmplpoyeeReimbRate = Decimal.Zero
        ld_CostSQLForeignWithoutTaxCalcAndMU = Decimal.Zero
        ld_CostSQLWithoutTaxCalcAndMU = Decimal.Zero

        ' The foreign cost string prefers hdnActualForeignCost, but it counts only when the
        ' visible txtForeignCost is non-blank; otherwise the foreign cost is zero. The multiplier
        ' defaults to 1 when blank and is forced to 1 when zero or negative, which keeps the
        ' division below defined.
        If hdnActualForeignCost.Value.Trim() = "" Then
            ls_ForeignCost = txtForeignCost.Text.Trim
        Else
            ls_ForeignCost = hdnActualForeignCost.Value.Trim
        End If

        If txtForeignCost.Text.Trim() <> "" Then
            ld_ForeignCostSQL = gf_ConvertUSNumToGlobalDecimal(ls_ForeignCost)
        Else
            ld_ForeignCostSQL = Decimal.Zero
        End If

        If txtCurrencyMultiplier.Text.Trim() <> "" Then
            ld_CurrencyMultiplier = gf_ConvertUSNumToGlobalDecimal(txtCurrencyMultiplier.Text.Trim)
        Else
            ld_CurrencyMultiplier = 1
        End If

        If ld_CurrencyMultiplier <= 0 Then

            ld_CurrencyMultiplier = 1

        End If


        ' Converting foreign cost to US dollars and dividing the same by the current currency multiplier
        ld_tempELCost = ld_ForeignCostSQL / ld_CurrencyMultiplier

        ' The stored cost is recomputed from the foreign cost divided by the multiplier, replacing
        ' what the schedule or expense-table logic produced. Both net figures strip purchase tax:
        ' units × cost ÷ (1 + rate/100). Example: foreign cost 110 with multiplier 1.1 gives cost
        ' 100, and 2 units at 10% purchase tax give 2 × 100 ÷ 1.1 ≈ 181.82.
        ld_CostSQLWithoutTaxCalcAndMU = CType(ld_UnitsSQL * ld_tempELCost / (1 + (gf_ConvertUSNumToGlobalDecimal(txtELPurchaseTaxRate.Text.Trim) / 100)), Decimal)

        ld_CostSQLForeignWithoutTaxCalcAndMU = CType(ld_UnitsSQL * ld_ForeignCostSQL / (1 + (gf_ConvertUSNumToGlobalDecimal(txtELPurchaseTaxRate.Text.Trim) / 100)), Decimal)

        ' calculating the decimal values before inserting into the sql server database to avoid overflows.

        ld_EmplpoyeeReimbRate = ld_CostSQLForeignWithoutTaxCalcAndMU * (1 + (ld_tempMarkUp / 100)) * (1 + ((ld_tempELTax1 + ld_tempELTax2 + ld_tempELTax3) / 100))
        ' Charged amount = net cost × (1 + markup/100) × (1 + sum of the three taxes/100); the
        ' employee reimbursement applies the same factors to the foreign net cost. Continuing the
        ' example with 10% markup and taxes 5, 0, 0: 181.82 × 1.10 × 1.05 = 210.00.
        ld_TotalAmtCharged = ld_CostSQLWithoutTaxCalcAndMU * (1 + (ld_tempMarkUp / 100)) * (1 + ((ld_tempELTax1 + ld_tempELTax2 + ld_tempELTax3) / 100))

        ' FormatNumber rounds to the session's DecimalPlacesForAmounts, and CDec turns the text
        ' back into a decimal.
        ld_TotalAmtCharged = CDec(FormatNumber(ld_TotalAmtCharged, CInt(Session("DecimalPlacesForAmounts"))))

        ' When both cost and computed amount are zero, the amount typed in txtchgAmt is kept.
        ' Otherwise the computed amount is written back to the box.
        If ld_tempELCost = 0 AndAlso ld_TotalAmtCharged = 0 Then
            ld_TotalAmtCharged = txtchgAmt.Text
        Else
            txtchgAmt.Text = ld_TotalAmtCharged
        End If


        ls_ExpLogUpdate = ""
        ls_ExpLogInsert = ""

        ' A new GUID is generated on every save but is used only as the key of an inserted row.
        ls_ELGuid = Guid.NewGuid()
        ls_Summary_Exp = ""

        If pIsExisting Then
            ' The JET provider gets #date# literals and others quoted strings, both produced by
            ' MakeUSDATE; LastUpdated is the current time converted to UTC. DatePaid is written
            ' only for paid entries whose paid-date box holds a value other than blank or the
            ' MM/DD/YYYY placeholder.
            ls_ExpLogUpdate = "UPDATE ExpenseLog SET "

            If UCase(Session("gs_DataProvider")) = "JET" Then

                ls_ExpLogUpdate &= "ELDate = #" & MakeUSDATE(ls_EntryDate, False) & "#, "
                ls_ExpLogUpdate &= "LastUpdated = #" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "#, "

                If li_PaidFlag = -1 Then

                    If Not System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern = "M/d/yyyy" Then
                        ls_ELPaidDate = Me.txtddMonthPaid.Text
                    Else

                        ls_ELPaidDate = Me.txtddMonthPaid.Text
                    End If

                    If Not ls_ELPaidDate = "MM/DD/YYYY" AndAlso ls_ELPaidDate <> "" Then

                        ls_ExpLogUpdate &= "DatePaid = #" & MakeUSDATE(CDate(ls_ELPaidDate), False) & "#, "

                    End If

                End If

            Else

                ls_ExpLogUpdate &= "ELDate = '" & MakeUSDATE(ls_EntryDate, False) & "', "
                ls_ExpLogUpdate &= "LastUpdated = '" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "', "

                If li_PaidFlag = -1 Then
                    If Not System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern = "M/d/yyyy" Then
                        ls_ELPaidDate = Me.txtddMonthPaid.Text
                    Else

                        ls_ELPaidDate = Me.txtddMonthPaid.Text
                    End If

                    If Not ls_ELPaidDate = "MM/DD/YYYY" AndAlso ls_ELPaidDate <> "" Then

                        ls_ExpLogUpdate &= "DatePaid = '" & MakeUSDATE(CDate(ls_ELPaidDate), False) & "', "

                    End If
                End If

            End If

            ls_ExpLogUpdate &= "EmployeeID = '" & fs_SqlText(ls_Employee) & "', "
            ls_ExpLogUpdate &= "ProjectID = '" & fs_SqlText(ls_Project) & "', "
            ls_ExpLogUpdate &= "ExpID = '" & fs_SqlText(ls_ExpenseTemp) & "', "
            ls_ExpLogUpdate &= "ELDescription = '" & ls_ExpLogDescription & "', "
            If Not ls_1stApprID = "" Then ls_ExpLogUpdate &= "ApprovedBy = '" & fs_SqlText(ls_1stApprID) & "', "

            'if the EL memo originally had a predefined memo or currently has a predefined memo assigned to it then dont save the changes.
            'if changes to the memo field then save.

            If lb_ELMemoHidden = False And Not ls_ELMemo = "" Then
                ' The memo is written only when one was chosen and is non-empty. Otherwise ELMemo
                ' is set to NULL with flag 0, so emptying the box on an update removes a stored
                ' memo.
                ls_ExpLogUpdate &= "ELMemo = '" & ls_ELMemo & "', "
                ls_ExpLogUpdate &= "ELMemoFlag = -1, "
            Else

                ls_ExpLogUpdate &= "ELMemo=NULL,"
                ls_ExpLogUpdate &= "ELMemoFlag = 0, "

            End If

            ' Numbers pass through gf_ConvertNumToUSDecimal before concatenation, the counterpart
            ' of the gf_ConvertUSNumToGlobalDecimal parsing applied to input.
            ls_ExpLogUpdate &= "ELUnits = " & gf_ConvertNumToUSDecimal(CStr(ld_UnitsSQL)) & ", "
            ls_ExpLogUpdate &= "ELCost = " & gf_ConvertNumToUSDecimal(CStr(ld_tempELCost)) & ", "
            ls_ExpLogUpdate &= "ELMarkUP = " & gf_ConvertNumToUSDecimal(CStr(ld_tempMarkUp)) & ", "
            ls_ExpLogUpdate &= "ElchgAmt = " & gf_ConvertNumToUSDecimal(CStr(ld_TotalAmtCharged)) & ", "

            ' A tax box reading 0 writes a literal 0. Otherwise the derived rate is written, which
            ' may come from the fee schedule rather than the box. This sits outside any Try, so a
            ' non-numeric box makes CDbl throw out of the method.
            If CDbl(Me.txtELTax1.Text) = 0 Then
                ls_ExpLogUpdate &= "ELTax1 = 0, "
            Else
                ls_ExpLogUpdate &= "ELTax1 = " & gf_ConvertNumToUSDecimal(CStr(ld_tempELTax1)) & ", "
            End If

            If CDbl(Me.txtELTax2.Text) = 0 Then
                ls_ExpLogUpdate &= "ELTax2 = 0, "
            Else
                ls_ExpLogUpdate &= "ELTax2 = " & gf_ConvertNumToUSDecimal(CStr(ld_tempELTax2)) & ", "
            End If

            If CDbl(Me.txtELTax3.Text) = 0 Then
                ls_ExpLogUpdate &= "ELTax3 = 0, "
            Else
                ls_ExpLogUpdate &= "ELTax3 = " & gf_ConvertNumToUSDecimal(CStr(ld_tempELTax3)) & ", "
            End If

            ls_ExpLogUpdate &= "ELTaxFlag = " & ls_TaxFlagValue & ", "

            ' Flags use the -1/0 convention. ELPosted takes li_Approved, and ApprovalStatus
            ' carries the 0 or 2 derived above.
            ls_ExpLogUpdate &= "ELBillable = " & CStr(li_BillFlag) & ", "
            ls_ExpLogUpdate &= "ELPosted = " & CStr(li_Approved) & ", "
            ls_ExpLogUpdate &= "Reimbursable = " & CStr(li_ReimFlag) & ", "
            ls_ExpLogUpdate &= "ELPaid = " & CStr(li_PaidFlag) & ", "

            ls_ExpLogUpdate &= "Other1 = '" & ls_Other1 & "',"
            ls_ExpLogUpdate &= "Other2 = '" & ls_Other2 & "',"
            ls_ExpLogUpdate &= "Other3 = '" & ls_Other3 & "',"
            ls_ExpLogUpdate &= "Other4 = '" & ls_Other4 & "',"
            ls_ExpLogUpdate &= "Other5 = '" & ls_Other5 & "',"
            ls_ExpLogUpdate &= "Other6 = '" & ls_Other6 & "',"
            ls_ExpLogUpdate &= "ELXtra = " & CStr(li_XtraFlag) & ","
            ' The three flag checkboxes are written as quoted '-1' or '0', unlike the unquoted
            ' flags above.
            ls_ExpLogUpdate += "ELFlag1 = '" & IIf(chkFlag1.Checked, -1, 0) & "',"
            ls_ExpLogUpdate += "ELFlag2 = '" & IIf(chkFlag2.Checked, -1, 0) & "',"
            ls_ExpLogUpdate += "ELFlag3 = '" & IIf(chkFlag3.Checked, -1, 0) & "',"
            ls_ExpLogUpdate &= "ShowMemoOnInvoice = '" & CInt(chkShowELMemoOnInvoice.Checked) & "',"
            ls_ExpLogUpdate &= "ShowMemoOnJournal = '" & CInt(chkShowELMemoOnJournal.Checked) & "',"
            ls_ExpLogUpdate &= "ApprovalStatus = " & CStr(li_ApprovalStatus) & ","
            ls_ExpLogUpdate &= "PurchaseTaxRate = " & gf_ConvertNumToUSDecimal(txtELPurchaseTaxRate.Text.Trim()) & ", "


            ' Empty classification, account or class values are stored as NULL rather than empty
            ' strings. ClassID passes through gf_IsGuidMalformed and uses the provider-specific
            ' GUID literal.
            If ls_ClassID_Select <> "" Then
                ls_ExpLogUpdate &= " Classification = '" & ls_ClassID_Select & "',"
            Else
                ls_ExpLogUpdate &= " Classification=NULL,"

            End If

            If ls_IncomeAccount <> "" Then
                ls_ExpLogUpdate &= " IncomeAccountID = '" & fs_SqlText(ls_IncomeAccount) & "',"
            Else
                ls_ExpLogUpdate &= " IncomeAccountID=NULL,"
            End If

            If ls_ExpenseAccount <> "" Then
                ls_ExpLogUpdate &= " ExpenseAccountID = '" & fs_SqlText(ls_ExpenseAccount) & "',"
            Else
                ls_ExpLogUpdate &= " ExpenseAccountID=NULL,"
            End If

            If ls_ClassID = "" Then
                ls_ExpLogUpdate &= " ClassID=NULL,"
            Else
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ls_ExpLogUpdate &= " ClassID = {guid {" & gf_IsGuidMalformed(ls_ClassID) & "}},"
                Else
                    ls_ExpLogUpdate &= " ClassID = '" & gf_IsGuidMalformed(ls_ClassID) & "',"
                End If
            End If


            If ld_ForeignCostSQL <> 0 Then
                ls_ExpLogUpdate &= " ELCostForeign = " & gf_ConvertNumToUSDecimal(CStr(ld_ForeignCostSQL)) & ", "
            Else
                ls_ExpLogUpdate &= " ELCostForeign=0,"
            End If

            ' isSub is -1 in view index 2 and 0 in index 0. In any other view it is copied from
            ' the employee's own isSub.
            ls_ExpLogUpdate &= "isSub = "

            If Me.cmbViewBy.SelectedIndex = 2 Then
                ls_ExpLogUpdate &= "-1, "

            ElseIf Me.cmbViewBy.SelectedIndex = 0 Then
                ls_ExpLogUpdate &= "0, "

            Else
                ls_ExpLogUpdate &= gf_ExecuteQueryScalar("SELECT isSub FROM Employee WHERE EmployeeID = '" & fs_SqlText(ls_Employee) & "'", CType(Session("cnGlobal"), OleDb.OleDbConnection)) & ", "
            End If

            ' CHANGE FOR EXPENSE TYPE
            Dim ls_ExpenseType As String
            Dim ls_ExpenseType1 As String

            ' ExpType is copied from the Expense table on every update, so the entry picks up the
            ' expense's current type.
            ls_ExpenseType1 = "SELECT ExpType FROM Expense WHERE ExpID = '" & fs_SqlText(ls_ExpenseTemp) & "'"

            ls_ExpenseType = gf_ExecuteQueryScalar(ls_ExpenseType1, CType(Session("cnGlobal"), OleDb.OleDbConnection))

            ls_ExpLogUpdate = ls_ExpLogUpdate & "ExpType =  '" & fs_SqlText(ls_ExpenseType) & "', "

            ' A blank or "0" multiplier box stores 1, the same value the cost formula used.
            If txtCurrencyMultiplier.Text = "" OrElse txtCurrencyMultiplier.Text = "0" Then
                ls_ExpLogUpdate = ls_ExpLogUpdate & "CurrencyMultiplier = 1, "
            Else
                ls_ExpLogUpdate = ls_ExpLogUpdate & "CurrencyMultiplier = " & gf_ConvertNumToUSDecimal(CStr(ld_CurrencyMultiplier)) & ", " ' Adding Currency Multiplier to the database
            End If
            ' CHANGE for EXPENSE TYPE ENDS HERE
            ' get the currency id as an extra field and append to the credit card id 
            ls_ELCurrencyID = ""

            If ddELCurrency.SelectedItem IsNot Nothing Then
                ls_ELCurrencyID = ddELCurrency.SelectedItem.Value.Split(delimitedCurrItems)(0)
            End If

            ' CurrencyID is the last SET item and has no trailing comma, so any new column must go
            ' before it. A blank currency stores NULL.
            If ls_ELCurrencyID = "" Then
                ls_ExpLogUpdate = ls_ExpLogUpdate & " CurrencyID=NULL" ' Changing CreditCard Field to CurrencyID Field
            Else

                If UCase(Session("gs_DataProvider")) = "JET" Then

                    ls_ExpLogUpdate = ls_ExpLogUpdate & " CurrencyID= {guid {" & fs_SqlGuid(ls_ELCurrencyID) & "}}"

                Else

                    ls_ExpLogUpdate = ls_ExpLogUpdate & " CurrencyID='" & fs_SqlGuid(ls_ELCurrencyID) & "'"

                End If

            End If

            If ls_SubConChecked = "" Then
                ls_SubConChecked = "N"
            End If

            ' The WHERE clause keys on txtELID, and fs_SqlGuid reduces an unparsable key to an
            ' empty string.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ls_ExpLogUpdate = ls_ExpLogUpdate & " WHERE ELID = {guid {" & fs_SqlGuid(ls_ELID) & "}};"
            Else
                ls_ExpLogUpdate = ls_ExpLogUpdate & " WHERE ELID = '{" & fs_SqlGuid(ls_ELID) & "}';"
            End If

            ls_ELID = ls_ELID.ToString()

            ls_Summary_Exp = "Data Updated Successfully"

        Else ' Inserting data
            ' The column list and value list are built in parallel, so every column appended must
            ' be matched by exactly one value in the same position. The new GUID becomes ELID and
            ' also ls_ELID, which the journal and workflow calls use after the write.
            ls_ExpLogInsert = "INSERT INTO ExpenseLog ("

            If UCase(Session("gs_DataProvider")) = "JET" Then

                ls_ExpLogInsert = ls_ExpLogInsert & "ELID,"
                ls_ExpLogInsertValues = "{guid {" & ls_ELGuid.ToString() & "}},"
                ls_ELID = ls_ELGuid.ToString()
                ls_ExpLogInsert = ls_ExpLogInsert & "LastUpdated,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "#,"
                ls_ExpLogInsert = ls_ExpLogInsert & "ELDate,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "#" & MakeUSDATE(ls_EntryDate, False) & "#,"

                If li_PaidFlag = -1 Then

                    If Not System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern = "M/d/yyyy" Then
                        ls_ELPaidDate = Me.txtddMonthPaid.Text
                    Else

                        ls_ELPaidDate = Me.txtddMonthPaid.Text

                    End If

                    If Not ls_ELPaidDate = "MM/DD/YYYY" AndAlso ls_ELPaidDate <> "" Then
                        ls_ExpLogInsert = ls_ExpLogInsert & "DatePaid,"
                        ls_ExpLogInsertValues = ls_ExpLogInsertValues & "#" & MakeUSDATE(ls_ELPaidDate, False) & "#, "
                    End If

                End If

            Else

                ls_ExpLogInsert = ls_ExpLogInsert & "ELID,"
                ls_ExpLogInsertValues = "'{" & ls_ELGuid.ToString() & "}',"
                ls_ELID = ls_ELGuid.ToString()
                ls_ExpLogInsert = ls_ExpLogInsert & "LastUpdated,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "',"
                ls_ExpLogInsert = ls_ExpLogInsert & "ELDate,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & MakeUSDATE(ls_EntryDate, False) & "',"

                ' Non-JET providers re-normalise the paid date through gf_ConvertDateToString
                ' before MakeUSDATE; the JET branch passes the box text directly.
                If li_PaidFlag = -1 AndAlso Not Me.txtddMonthPaid.Text = "MM/DD/YYYY" AndAlso Me.txtddMonthPaid.Text <> "" Then
                    ls_ELPaidDate = gf_ConvertDateToString(CType(Me.txtddMonthPaid.Text, Date).Day, CType(Me.txtddMonthPaid.Text, Date).Month, CType(Me.txtddMonthPaid.Text, Date).Year)
                    ls_ExpLogInsert = ls_ExpLogInsert & "DatePaid,"
                    ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & MakeUSDATE(ls_ELPaidDate, False) & "', "
                End If

            End If

            ls_ExpLogInsert = ls_ExpLogInsert & "EmployeeID,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & fs_SqlText(ls_Employee) & "',"
            ls_ExpLogInsert = ls_ExpLogInsert & "ProjectID,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & fs_SqlText(ls_Project) & "',"
            ls_ExpLogInsert = ls_ExpLogInsert & "ExpID,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & fs_SqlText(ls_ExpenseTemp) & "',"
            ls_ExpLogInsert = ls_ExpLogInsert & "ELDescription,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & ls_ExpLogDescription & "',"
            If Not ls_1stApprID = "" Then
                ls_ExpLogInsert = ls_ExpLogInsert & "ApprovedBy,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & fs_SqlText(ls_1stApprID) & "',"
            End If
            ' New rows always start with ELBilled 'N'.
            ls_ExpLogInsert = ls_ExpLogInsert & "ELBilled,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'N',"

            ' ELMemo is included only when a memo was chosen; otherwise only ELMemoFlag 0 is
            ' written and ELMemo stays out of the column list.
            If lb_ELMemoHidden = False Then
                ls_ExpLogInsert = ls_ExpLogInsert & "ELMemo,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & ls_ELMemo & "',"
                ls_ExpLogInsert = ls_ExpLogInsert & "ELMemoFlag,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "-1,"
            Else
                ls_ExpLogInsert = ls_ExpLogInsert & "ELMemoFlag,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "0,"
            End If
            ls_ExpLogInsert = ls_ExpLogInsert & "ELUnits,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & gf_ConvertNumToUSDecimal(CStr(ld_UnitsSQL)) & ","

            ls_ExpLogInsert = ls_ExpLogInsert & "ELCost,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & gf_ConvertNumToUSDecimal(CStr(ld_tempELCost)) & ","

            ls_ExpLogInsert = ls_ExpLogInsert & "ELMarkup,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & gf_ConvertNumToUSDecimal(CStr(ld_tempMarkUp)) & ","

            ls_ExpLogInsert = ls_ExpLogInsert & "ELchgAmt,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & gf_ConvertNumToUSDecimal(CStr(ld_TotalAmtCharged)) & ","

            ls_ExpLogInsert = ls_ExpLogInsert & "ELTax1,"
            ' A hidden tax box writes the derived rate. A visible one writes 0 when it reads 0,
            ' otherwise the derived rate.
            If Not txtELTax1.Visible Then
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & gf_ConvertNumToUSDecimal(CStr(ld_tempELTax1)) & ","
            Else
                If CDbl(Me.txtELTax1.Text) = 0 Then
                    ls_ExpLogInsertValues = ls_ExpLogInsertValues & "0" & ","
                Else
                    ls_ExpLogInsertValues = ls_ExpLogInsertValues & gf_ConvertNumToUSDecimal(CStr(ld_tempELTax1)) & ","
                End If
            End If

            ls_ExpLogInsert = ls_ExpLogInsert & "ELTax2,"
            If Not txtELTax2.Visible Then
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & gf_ConvertNumToUSDecimal(CStr(ld_tempELTax2)) & ","
            Else
                If CDbl(Me.txtELTax2.Text) = 0 Then
                    ls_ExpLogInsertValues = ls_ExpLogInsertValues & "0" & ","
                Else
                    ls_ExpLogInsertValues = ls_ExpLogInsertValues & gf_ConvertNumToUSDecimal(CStr(ld_tempELTax2)) & ","
                End If

            End If

            ls_ExpLogInsert = ls_ExpLogInsert & "ELTax3,"
            If Not txtELTax3.Visible Then
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & gf_ConvertNumToUSDecimal(CStr(ld_tempELTax3)) & ","
            Else
                If CDbl(Me.txtELTax3.Text) = 0 Then
                    ls_ExpLogInsertValues = ls_ExpLogInsertValues & "0" & ","
                Else
                    ls_ExpLogInsertValues = ls_ExpLogInsertValues & gf_ConvertNumToUSDecimal(CStr(ld_tempELTax3)) & ","
                End If

            End If

            ls_ExpLogInsert = ls_ExpLogInsert & "ELTaxFlag,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & ls_TaxFlagValue & ","

            ls_ExpLogInsert = ls_ExpLogInsert & "ELBillable,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & CStr(li_BillFlag) & ","

            ls_ExpLogInsert = ls_ExpLogInsert & "ApprovalStatus,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & CStr(li_ApprovalStatus) & ","

            ls_ExpLogInsert = ls_ExpLogInsert & "Reimbursable,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & CStr(li_ReimFlag) & ","

            ls_ExpLogInsert = ls_ExpLogInsert & "ELPaid,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & CStr(li_PaidFlag) & ","
            ls_ExpLogInsert = ls_ExpLogInsert & "ShowMemoOnInvoice,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & CInt(chkShowELMemoOnInvoice.Checked) & ","
            ls_ExpLogInsert = ls_ExpLogInsert & "ShowMemoOnJournal,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & CInt(chkShowELMemoOnJournal.Checked) & ","
            ls_ExpLogInsert = ls_ExpLogInsert & "Other1,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & ls_Other1 & "',"
            ls_ExpLogInsert = ls_ExpLogInsert & "Other2,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & ls_Other2 & "',"
            ls_ExpLogInsert = ls_ExpLogInsert & "Other3,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & ls_Other3 & "',"
            ls_ExpLogInsert = ls_ExpLogInsert & "Other4,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & ls_Other4 & "',"
            ls_ExpLogInsert = ls_ExpLogInsert & "Other5,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & ls_Other5 & "',"
            ls_ExpLogInsert = ls_ExpLogInsert & "Other6,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & ls_Other6 & "',"
            ls_ExpLogInsert = ls_ExpLogInsert & "PurchaseTaxRate, "
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & gf_ConvertNumToUSDecimal(txtELPurchaseTaxRate.Text.Trim()) & ", "


            If ls_ClassID_Select <> "" Then
                ls_ExpLogInsert = ls_ExpLogInsert & "Classification,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & ls_ClassID_Select & "',"
            Else
                ls_ExpLogInsert = ls_ExpLogInsert & "Classification,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "NULL,"
            End If

            If ls_IncomeAccount <> "" Then
                ls_ExpLogInsert = ls_ExpLogInsert & "IncomeAccountID,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & fs_SqlText(ls_IncomeAccount) & "',"
            Else
                ls_ExpLogInsert = ls_ExpLogInsert & "IncomeAccountID,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "NULL,"
            End If

            If ls_ExpenseAccount <> "" Then
                ls_ExpLogInsert = ls_ExpLogInsert & "ExpenseAccountID,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & fs_SqlText(ls_ExpenseAccount) & "',"
            Else
                ls_ExpLogInsert = ls_ExpLogInsert & "ExpenseAccountID,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "NULL,"
            End If


            If ls_ClassID = "" Then
                ls_ExpLogInsert = ls_ExpLogInsert & "ClassID,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "NULL,"
            Else

                If UCase(Session("gs_DataProvider")) = "JET" Then

                    ls_ExpLogInsert = ls_ExpLogInsert & "ClassID,"
                    ls_ExpLogInsertValues = ls_ExpLogInsertValues & "{guid {" & fs_SqlGuid(ls_ClassID.ToString()) & "}},"

                Else

                    ls_ExpLogInsert = ls_ExpLogInsert & "ClassID,"
                    ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & fs_SqlGuid(ls_ClassID.ToString()) & "',"

                End If

            End If

            ls_ExpLogInsert = ls_ExpLogInsert & "ELXtra,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & CStr(li_XtraFlag) & ","

            ls_ExpLogInsert = ls_ExpLogInsert & "ELFlag1,"
            ls_ExpLogInsertValues += "'" & IIf(chkFlag1.Checked, -1, 0) & "',"

            ls_ExpLogInsert = ls_ExpLogInsert & "ELFlag2,"
            ls_ExpLogInsertValues += "'" & IIf(chkFlag2.Checked, -1, 0) & "',"

            ls_ExpLogInsert = ls_ExpLogInsert & "ELFlag3,"
            ls_ExpLogInsertValues += "'" & IIf(chkFlag3.Checked, -1, 0) & "',"

            ' CreatedOn, like LastUpdated, is the current time converted to UTC in the provider's
            ' date literal style.
            If Session("gs_DataProvider").ToString().ToUpper() = "JET" Then

                ls_ExpLogInsert = ls_ExpLogInsert & "CreatedOn,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "#, "

            Else

                ls_ExpLogInsert = ls_ExpLogInsert & "CreatedOn,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "', "


            End If


            ls_ExpLogInsert = ls_ExpLogInsert & "ELPosted,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & CStr(li_Approved) & ","

            If ld_ForeignCostSQL <> 0 Then
                ls_ExpLogInsert = ls_ExpLogInsert & "ELCostForeign,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & gf_ConvertNumToUSDecimal(CStr(ld_ForeignCostSQL)) & ","
            Else
                ls_ExpLogInsert = ls_ExpLogInsert & "ELCostForeign,"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "0,"

            End If

            ls_ExpLogInsert = ls_ExpLogInsert & "CurrencyMultiplier,"
            ls_ExpLogInsertValues = ls_ExpLogInsertValues & gf_ConvertNumToUSDecimal(CStr(ld_CurrencyMultiplier)) & ","

            ls_ExpLogInsert = ls_ExpLogInsert & "isSub, "

            If Me.cmbViewBy.SelectedIndex = 2 Then
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "-1, "

            ElseIf Me.cmbViewBy.SelectedIndex = 0 Then
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "0, "

            Else
                ' get the isSub value for the employee from Employee table

                ls_ExpLogInsertValues = ls_ExpLogInsertValues & gf_ExecuteQueryScalar("SELECT isSub FROM Employee WHERE EmployeeID = '" & fs_SqlText(ls_Employee) & "'", CType(Session("cnGlobal"), OleDb.OleDbConnection)) & ", "
            End If

            ' Unlike the update, ExpType is inserted unquoted, and as NULL when the expense has
            ' none.
            ls_ExpLogInsert = ls_ExpLogInsert & "ExpType,"
            Dim ls_ExpenseType As String

            ls_ExpenseType = gf_ExecuteQueryScalar("SELECT ExpType FROM Expense WHERE ExpID = '" & fs_SqlText(ls_ExpenseTemp) & "'", CType(Session("cnGlobal"), OleDb.OleDbConnection))

            If ls_ExpenseType <> "" Then
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & ls_ExpenseType & ", "
            Else
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "NULL, "
            End If

            ' CHANGES FOR CURRENCY CODE STARTS HERE
            ' get the currency id as an extra field and append to the credit card id 

            Dim ls_CurrencyID As String

            ls_CurrencyID = ""
            If ddELCurrency.SelectedItem IsNot Nothing Then
                ls_CurrencyID = ddELCurrency.SelectedItem.Value.Split(delimitedCurrItems)(0)
            End If

            ' CurrencyID closes both lists without a trailing comma and must stay last, because
            ' the closing parentheses are appended straight after.
            If ls_CurrencyID = "" Then

                ls_ExpLogInsert = ls_ExpLogInsert & "CurrencyID"
                ls_ExpLogInsertValues = ls_ExpLogInsertValues & "NULL"

            Else

                If UCase(Session("gs_DataProvider")) = "JET" Then

                    ls_ExpLogInsert = ls_ExpLogInsert & "CurrencyID"
                    ls_ExpLogInsertValues = ls_ExpLogInsertValues & "{guid {" & fs_SqlGuid(ls_CurrencyID.ToString()) & "}}"

                Else

                    ls_ExpLogInsert = ls_ExpLogInsert & "CurrencyID"
                    ls_ExpLogInsertValues = ls_ExpLogInsertValues & "'" & fs_SqlGuid(ls_CurrencyID.ToString()) & "'"

                End If

            End If

            ls_ExpLogInsert = ls_ExpLogInsert & ") VALUES ( " & ls_ExpLogInsertValues & ");"
            ls_Summary_Exp = "Data Saved Successfully"
        End If

        Try

            ' Updates go through only when the entry date is strictly after
            ' Session("gs_ClosingDate"), so an entry dated on the closing date is refused.
            If pIsExisting Then
                If CDate(ls_EntryDate) > Session("gs_ClosingDate") Then
                    gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), ls_ExpLogUpdate)


                    ' After the update, this ELID goes to gp_InsertReimbursableVB. When the
                    ' licence, evaluation or Enterprise condition holds and a card item is
                    ' selected, it also goes to gp_InsertCreditCardsIntoAP. A blank, empty or
                    ' empty-GUID card selects the call with an empty card and True.
                    Dim UpdateRecID As ArrayList
                    UpdateRecID = New ArrayList

                    UpdateRecID.Add(ls_ELID.ToString())
                    gp_InsertReimbursableVB(UpdateRecID, False, False)

                    If (HttpContext.Current.Session("gb_HasAPLicense") = True Or HttpContext.Current.Session("InEvalMode") = True Or HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise" Or (Session("Mode") = "HOST" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise")) AndAlso Me.ddCreditCard.SelectedItem IsNot Nothing Then

                        If Not Me.ddCreditCard.SelectedItem.Text = "" Then


                            If ddCreditCard.SelectedValue <> System.Guid.Empty.ToString() AndAlso Me.ddCreditCard.SelectedValue <> "" Then
                                gp_InsertCreditCardsIntoAP(UpdateRecID, ddCreditCard.SelectedValue, False)

                            Else

                                gp_InsertCreditCardsIntoAP(UpdateRecID, "", True)

                            End If

                        Else

                            gp_InsertCreditCardsIntoAP(UpdateRecID, "", True)

                        End If

                    End If

                    ' The result is set before the journal, change-flag and event-log calls, so an
                    ' exception from any of them reaches the Catch, which turns the result back to
                    ' False even though the row was written.
                    fp_updateEL = True

                    fp_AddJournal(ls_ELID, lb_ELMemoHidden, True)

                    fp_SetChangedFieldFlags()

                    If fs_AutomaticPJNote = String.Empty Then

                        WriteToEventLogFile(Session("gs_UserID").ToString(), "Expense Log", "Modify", txtEmpProj.Text)
                    Else
                        Try
                            WriteToEventLogFile(HttpContext.Current.Session("gs_UserID").ToString(), "Expense Log", "Modify", txtEmpProj.Text & fs_AutomaticPJNote)
                        Catch ex As Exception

                        End Try

                    End If

                    ' Workflow records are written only for approved updates (status 2) or fully
                    ' unapproved ones (status 0 and not posted).
                    If li_ApprovalStatus = 2 Then
                        gf_WriteToWorkFlow(ls_ELID.ToString(), 7, 2, CType(Session("gs_UserID"), String), ls_Employee & "", "", "Billing and Payroll")
                    ElseIf (li_ApprovalStatus = 0 And li_Approved = 0) Then
                        gf_WriteToWorkFlow(ls_ELID.ToString(), 7, 5, CType(Session("gs_UserID"), String), ls_Employee & "", "", "Billing and Payroll")
                    End If

                Else

                    fp_updateEL = False
                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> alert('Expense Log entries with date prior to the closing date cannot be updated.'); </script>")
                End If
            Else

                ' Inserts are refused when the entry date is on or before the closing date, but
                ' only when neither date is the zero date.
                If CDate(ls_EntryDate) <> #12:00:00 AM# AndAlso CDate(Session("gs_ClosingDate")) <> #12:00:00 AM# AndAlso CDate(ls_EntryDate) <= CDate(Session("gs_ClosingDate")) Then

                    fp_updateEL = False
                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> alert('Expense entry date cannot be set to a date older than the closing date.'); </script>")

                ElseIf gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), ls_ExpLogInsert) > 0 Then

                    ' gf_ExecuteQuery's return value is treated as a row count; only a positive
                    ' count runs these follow-up steps. pIsExisting is ByVal, so changing it
                    ' affects only the rest of this call. Putting the new key into txtELID is what
                    ' makes the next save an update.
                    pIsExisting = True
                    Me.txtELID.Text = ls_ELGuid.ToString()

                    Dim InsertRecID As ArrayList
                    InsertRecID = New ArrayList

                    InsertRecID.Add(ls_ELGuid.ToString())
                    gp_InsertReimbursableVB(InsertRecID, False, False)
                    If HttpContext.Current.Session("gb_HasAPLicense") = True Or HttpContext.Current.Session("InEvalMode") = True Or HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise" Or (Session("Mode") = "HOST" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise") Then

                        If (Not Me.ddCreditCard.SelectedItem Is Nothing AndAlso Not Me.ddCreditCard.SelectedIndex = -1) Then

                            If ddCreditCard.SelectedValue <> System.Guid.Empty.ToString() AndAlso Me.ddCreditCard.SelectedValue <> "" Then
                                gp_InsertCreditCardsIntoAP(InsertRecID, ddCreditCard.SelectedValue, False)
                            Else

                                gp_InsertCreditCardsIntoAP(InsertRecID, "", True)

                            End If

                        Else

                            gp_InsertCreditCardsIntoAP(InsertRecID, "", True)

                        End If

                    End If

                    If Not li_Approved = 0 Then
                        chkApproved.Checked = If(li_Approved = 0, False, True)
                    End If


                    If li_ApprovalStatus = 2 Then
                        gf_WriteToWorkFlow(ls_ELGuid.ToString(), 7, 2, CType(Session("gs_UserID"), String), ls_Employee & "", "", "Billing and Payroll")
                    End If

                    fp_updateEL = True

                    fp_AddJournal(ls_ELID, lb_ELMemoHidden, False)


                    WriteToEventLogFile(Session("gs_UserID").ToString(), "Expense Log", "New", txtEmpProj.Text)

                    ' When Session("RBAddNewModeEE") is True, control passes to fp_NewEL;
                    ' otherwise the attachment and workflow links are shown for the saved entry.
                    If Session("RBAddNewModeEE") = True Then

                        fp_NewEL()
                    Else
                        If fp_updateEL = True Then
                            Me.lnkAttachFiles.Visible = True

                            lnkWorkFlow.Visible = True

                        End If

                    End If

                End If
            End If
        Catch ex As Exception

            ' Any exception from the write or its follow-ups yields False. A message from
            ' gf_ExtractCustomExceptionMessage replaces the summary, and only exceptions without
            ' one are logged.
            fp_updateEL = False

            Dim ls_Msg As String

            ls_Msg = gf_ExtractCustomExceptionMessage(ex)

            If Not ls_Msg = "" Then

                ls_Summary_Exp = ls_Msg

            Else

                gp_LogExceptionHandler(ex)
                ls_Summary_Exp = "Error occurred while saving or updating data."

            End If

        End Try

        ' PrevProj is stored on every path that reaches this point, successful or not, and the
        ' extra-flag rule compares against it on the next save.
        Me.ViewState("PrevProj") = ls_Project

        ' With TurnOffSaveUpdateMsgAlerts at -1, a successful save only sets window.status.
        ' Otherwise a success message is shown through gf_DisplayUpdateAddMessage.
        If fp_updateEL AndAlso Session("TurnOffSaveUpdateMsgAlerts") = -1 Then

            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript>window.status='" & ls_Summary_Exp & "' </script>")

        ElseIf fp_updateEL AndAlso (ls_Summary_Exp.Contains("Data Saved Successfully") Or ls_Summary_Exp.Contains("Data Updated Successfully")) Then

            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('" & ls_Summary_Exp & "','" & "MID" & "'); </script>")
        End If


    End Function
End Class
