Imports BQA.Core.DataAccess
Imports AuthenticationServices
Imports BQA.Core.Framework
Imports System.Data.OleDb
Imports BQCore
Partial Public Class Budget
    Inherits BasePage

#Region "Variable Declaration"

    ''' <summary>
    ''' Compares a budget's total with its project's contract amount and, when the budget changes,
    ''' offers to bring the contract amount into line. fp_CompareBudgetToContractAmount reads the
    ''' project and the budget's miscellaneous amount, then records the result in two hidden fields
    ''' and in ViewState. lnkExit_Click depends on those stored values from an earlier request to
    ''' decide whether to close or show the confirmation panel. The panel's OK button rewrites the
    ''' Project amounts, and its Cancel button just closes the window.
    ''' </summary>
    Dim fd_BudgetAmount As Double
    Dim fs_ProjectConType As String

    Protected WithEvents pnlContractMessage As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents LblMsgContractMessage As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Set to "True" when the project counts expenses toward its contract, so later handlers add
    ''' the expense total to the budget amount.
    ''' </summary>
    Protected WithEvents fbIsExpPartOfCont As Global.System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' Set to "True" only when the budget matched the contract amount at comparison time; the exit
    ''' handler prompts only in that case.
    ''' </summary>
    Protected WithEvents fbIsBudgetEqToConAmnt As Global.System.Web.UI.WebControls.HiddenField

#End Region

#Region "Methods"

    ''' <summary>
    ''' Builds the budget amount as labor total plus miscellaneous amount, plus the expense total
    ''' when ExpPartofContract is set. It then compares that amount with ProjectConAmt.
    ''' </summary>
    Private Sub fp_CompareBudgetToContractAmount()
        Try
            Dim fdr As DataRowCollection
            If (Request.QueryString("budProjectID").ToString <> "") Then
                Dim fs_Query As String
                ' Doubling single quotes keeps the query-string ID inside the SQL literal.
                fs_Query = "Select ProjectConAmt,ExpPartofContract,ProjectConType from project where ProjectID='" & Replace(Request.QueryString("budProjectID").ToString, "'", "''") & "'"
                fdr = mdlGProc.gf_GetDataRows(fs_Query)
                Dim fd_BudgetAmount As Double
                Dim fi_ExpOnCon As Integer
                Dim fd_ProjConAmt As Double
                Dim fs_BudMiscAmt As String
                fs_Query = "Select BudgetMiscAmt from Budget where BudgetID='" & Replace(Me.ddBudgetId.SelectedValue.Trim, "'", "''") & "'"
                fs_BudMiscAmt = ""
                ' An empty scalar result becomes 0. The query runs twice, once for the test and
                ' once for the value.
                fs_BudMiscAmt = If(gf_ExecuteQueryScalar(fs_Query, Session("cnGlobal")) = "", 0, gf_ExecuteQueryScalar(fs_Query, Session("cnGlobal")))
                If (Not fdr Is Nothing AndAlso fdr.Count > 0) Then
                    ' The string miscellaneous amount is converted implicitly, so labor "1000"
                    ' plus misc "250" gives 1250.
                    fd_BudgetAmount = CDbl(Me.txtLabTotal.Text) + fs_BudMiscAmt
                    fi_ExpOnCon = fdr(0)("ExpPartofContract")
                    fd_ProjConAmt = fdr(0)("ProjectConAmt")
                    fs_ProjectConType = fdr(0)("ProjectConType")
                    ViewState("fs_ProjectConType") = fs_ProjectConType
                    ' Any nonzero integer flag counts as True here.
                    If (fi_ExpOnCon) Then
                        fbIsExpPartOfCont.Value = "True"
                        fd_BudgetAmount = fd_BudgetAmount + Me.txtExpTotal.Text
                    End If
                    ' Both sides are rounded to cents, so 1250.004 and 1250.00 count as equal.
                    If (Math.Round(fd_ProjConAmt, 2) = Math.Round(fd_BudgetAmount, 2)) Then
                        fbIsBudgetEqToConAmnt.Value = "True"
                        ' The Me. prefix targets the field, because a local of the same name
                        ' shadows it in this method.
                        Me.fd_BudgetAmount = fd_BudgetAmount
                        ViewState("fd_BudgetAmount") = fd_BudgetAmount
                    End If
                End If
            End If
        Catch ex As Exception
            ' The exception is logged but not rethrown, so the hidden fields keep whatever values
            ' they already had.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

#End Region

#Region "Events"
    'Close the budget page 
    Private Sub lnkExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkExit.Click
        ' When the window was opened from project add, it closes and tries to refresh the opener
        ' instead of checking amounts.
        If ((Not Request.QueryString("frmprj") Is Nothing) AndAlso Request.QueryString("frmprj") = "projectadd") Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Budget), "MyWin", "<script language=Javascript>window.close(); try{window.opener.RefreshOpener()}catch(e){window.close();};</script>")
        Else
            ' The amount check runs only when the user may update both the budget and the project;
            ' otherwise the window just closes.
            If (Session("AllowUpdate_Budget") = "True" And Session("AllowUpdate_Proj") = "True") Then
                Dim fs_Query As String
                Dim fs_BudMiscAmt As String
                Dim fd_BudAmount As Double
                fs_BudMiscAmt = ""
                fs_Query = ""
                fs_Query = "Select BudgetMiscAmt from Budget where BudgetID='" & Replace(Me.ddBudgetId.SelectedValue.Trim, "'", "''") & "'"
                fs_BudMiscAmt = If(gf_ExecuteQueryScalar(fs_Query, Session("cnGlobal")) = "", 0, gf_ExecuteQueryScalar(fs_Query, Session("cnGlobal")))
                If (Me.fbIsExpPartOfCont.Value = "True") Then
                    ' Recomputes the current amount with the same formula the comparison used, so
                    ' it can be checked against the stored value.
                    fd_BudAmount = CDbl(Me.txtLabTotal.Text) + CDbl(Me.txtExpTotal.Text) + CDbl(fs_BudMiscAmt)
                Else
                    fd_BudAmount = CDbl(Me.txtLabTotal.Text) + CDbl(fs_BudMiscAmt)
                End If
                fs_ProjectConType = ViewState("fs_ProjectConType")
                ' If nothing was stored, CDbl of Nothing yields 0.
                fd_BudgetAmount = CDbl(ViewState("fd_BudgetAmount"))
                ' Prompts only if the amounts were equal before and the budget has since changed.
                If (Me.fbIsBudgetEqToConAmnt.Value = "True" And fd_BudgetAmount <> fd_BudAmount) Then
                    ' A zero budget for these contract types closes without offering the update.
                    If ((fd_BudAmount = 0 And (fs_ProjectConType = "Fixed" Or fs_ProjectConType = "Hourly Not to Exceed" Or fs_ProjectConType = "Percentage" Or fs_ProjectConType = "Recurring With Cap" Or fs_ProjectConType = "Cost + Fixed Fee"))) Then
                        Response.Write("<script>window.close();</script>")
                        Response.End()
                    Else
                        Dim fs_MsgLbl As String
                        fs_MsgLbl = ""
                        fs_MsgLbl = "Total " & Session("Budget_CustomLabel") & " Amount and " & Session("gs_Project_CusLabels_0") & " Contract Amount are equal. Do you want to update " & Session("gs_Project_CusLabels_0") & " Contract Amount?"
                        Me.LblMsgContractMessage.Text = fs_MsgLbl
                        ' Shows the confirmation at a fixed position and disables the bottom panel
                        ' until the user answers.
                        Me.pnlContractMessage.Style.Add("top", "170px")
                        Me.pnlContractMessage.Style.Add("left", "270px")
                        Me.pnlContractMessage.Visible = True
                        Me.pnlBottom.Enabled = False
                    End If
                Else
                    Response.Write("<script>window.close();</script>")
                    Response.End()
                End If
            Else
                Response.Write("<script>window.close();</script>")
                Response.End()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the current budget amount and writes it to the project as the new contract
    ''' amount.
    ''' </summary>
    Protected Sub BtnOkPnlMsgOnbilled_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnOkPnlMsgOnbilled.Click
        Me.pnlContractMessage.Visible = False
        Me.pnlBottom.Enabled = False
        fd_BudgetAmount = CDbl(ViewState("fd_BudgetAmount"))
        Dim fd_BudAmount As Double
        Dim fs_Query As String
        Dim fs_UpdProjConAmnt As String
        Dim fs_UpdProjLab As String
        Dim fs_BudMiscAmt As String
        fs_UpdProjLab = ""
        fs_BudMiscAmt = ""
        fs_Query = ""
        fs_Query = "Select BudgetMiscAmt from Budget where BudgetID='" & Replace(Me.ddBudgetId.SelectedValue.Trim, "'", "''") & "'"
        fs_BudMiscAmt = If(gf_ExecuteQueryScalar(fs_Query, Session("cnGlobal")) = "", 0, gf_ExecuteQueryScalar(fs_Query, Session("cnGlobal")))
        If (Me.fbIsExpPartOfCont.Value = "True") Then
            fd_BudAmount = CDbl(Me.txtLabTotal.Text) + CDbl(Me.txtExpTotal.Text) + CDbl(fs_BudMiscAmt)
        Else
            fd_BudAmount = CDbl(Me.txtLabTotal.Text) + CDbl(fs_BudMiscAmt)
        End If
        ' If the stored amount is zero, the whole new amount goes to labor and the expense part is
        ' reset to 0.
        If (fd_BudgetAmount = 0) Then
            fs_UpdProjConAmnt = "UPDATE Project set ProjectConAmt='" & fd_BudAmount & "',ContractLaborAmount='" & fd_BudAmount & "', ContractExpAmount = 0 " & _
                        "WHERE ProjectID='" & Replace(Request.QueryString("budProjectID").ToString(), "'", "''") & "';"
        Else
            ' Otherwise labor becomes the new amount minus the existing expense amount. For
            ' example, a new total of 800 with an expense amount of 300 gives labor of 500.
            fs_UpdProjConAmnt = "UPDATE Project set ProjectConAmt='" & fd_BudAmount & "', ContractLaborAmount = (" & fd_BudAmount & " - ContractExpAmount) " & _
                                "WHERE ProjectID='" & Replace(Request.QueryString("budProjectID").ToString(), "'", "''") & "';"
            ' When the expense amount exceeds the new total, labor would go negative, so this
            ' follow-up statement resets labor to the full contract amount and zeroes the expense
            ' part.
            fs_UpdProjLab = "UPDATE Project set ContractLaborAmount = ProjectConAmt,  ContractExpAmount = 0 WHERE ProjectID='" & Replace(Request.QueryString("budProjectID").ToString(), "'", "''") & "' AND ContractLaborAmount < 0 "
        End If

        gf_ExecuteQuery(Session("cnGlobal"), fs_UpdProjConAmnt)
        If (fs_UpdProjLab <> "") Then
            gf_ExecuteQuery(Session("cnGlobal"), fs_UpdProjLab)
        End If
        ' Reloads the opener so it shows the new contract amount, then closes this window.
        Response.Write("<script> window.opener.location=window.opener.location.href;window.close();</script>")
        Response.End()
    End Sub

    ''' <summary>
    ''' Declining the prompt leaves the project unchanged and closes the window.
    ''' </summary>
    Protected Sub BtnCancelPnlMsgOnbilled_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnCancelPnlMsgOnbilled.Click
        Me.pnlBottom.Enabled = True
        Me.pnlContractMessage.Visible = False
        Response.Write("<script>window.close();</script>")
        Response.End()
    End Sub

    ''' <summary>
    ''' Clears the current edit, then starts a new expense or activity row depending on the active
    ''' tab. Update stays disabled until that row is saved.
    ''' </summary>
    Private Sub lnkAddNewItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAddNewItem.Click
        fp_CancelBud()
        fp_EnableControls()
        If (Me.hdnCurrentTab.Value = "btnExpense") Then
            fp_AddExpense()
        Else
            fp_AddActivity()
        End If
        HideControls("Hide Grid", "New")
        Me.lnkUpdate.Enabled = False
    End Sub
#End Region

End Class
