Imports System.Data.OleDb
Imports Microsoft.VisualBasic.FileIO
Imports System.Net.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.HttpServerUtility

Partial Public Class br
    Inherits BasePage

    ''' <summary>
    ''' Gets the page ready for a new billing run and then loads it. First it saves any pending
    ''' percentage edits and releases units locked by this review session. Next it turns the View By
    ''' choice and the From/To ID boxes into one SQL WHERE fragment. That same fragment then goes to
    ''' fp_GetProjSettings, fp_RetrieveBills and fp_AddRecurringProjects. Any exception is handed to
    ''' gp_LogExceptionHandler and is not raised to the caller.
    ''' </summary>
    Private Sub fp_GenerateBills()
        Dim ls_ErrMsg, ls_SQLWhere As String
        Dim lb_OKtoContinue As Boolean

        Dim lb_log_exceptions As Boolean

        ls_ErrMsg = ""
        ls_SQLWhere = ""

        Try

            ' The hidden field holds a Boolean string such as "True" or "False", which CBool
            ' converts; any text that CBool cannot convert throws and ends up in the Catch below.
            If CBool(hdnPercentageChanged.Value) = True Then
                UpdateProjectPercentages()
                ' Resetting the flag means the same edits are not written to the projects again on
                ' the next run.
                hdnPercentageChanged.Value = False
            End If

            ' SCR# 8114 Change units that are locked ("L") to "N"
            fp_ChangeLtoN()

            lb_OKtoContinue = True

            ' The case values come from configurable session labels, and VB tests them top to
            ' bottom. For example, if Client_CustomLabel is "Client", choosing "Client Manager"
            ' reaches the fourth case and not the first.
            Select Case cmbViewBy.Text
                Case Session("Client_CustomLabel")

                    ' When only one bound is filled, it is copied into the other so the range
                    ' shrinks to a single ID. For example, From blank and To "P100" gives BETWEEN
                    ' 'P100' AND 'P100'. Every case below repeats this pattern.
                    If txtIDFrom.Text.Trim = "" Then
                        txtIDFrom.Text = txtIDTo.Text
                    End If

                    If txtIDTo.Text.Trim = "" Then
                        txtIDTo.Text = txtIDFrom.Text
                    End If

                    ' After the copying above, both boxes can only be blank if the user typed
                    ' nothing in either, so this is the one way to fail validation.
                    If txtIDFrom.Text.Trim = "" And txtIDTo.Text.Trim = "" Then
                        lb_OKtoContinue = False
                        ls_ErrMsg = "You must enter a " & Session("Client_CustomLabel") & " ID before generating bills."
                    Else
                        ' Single quotes are doubled so that an ID such as O'Neil becomes O''Neil
                        ' inside the literal. BETWEEN compares text here, so the range is
                        ' alphabetical and not numeric.
                        ls_SQLWhere = " (Project.ClientID BETWEEN '" & Replace(txtIDFrom.Text.Trim, "'", "''") & "' AND " & "'" & Replace(txtIDTo.Text.Trim, "'", "''") & "') "
                    End If


                Case Session("gs_Project_CusLabels_0") 'For SCR# 340
                    If txtIDFrom.Text.Trim = "" Then
                        txtIDFrom.Text = txtIDTo.Text
                    End If

                    If txtIDTo.Text.Trim = "" Then
                        txtIDTo.Text = txtIDFrom.Text
                    End If

                    If txtIDFrom.Text.Trim = "" And txtIDTo.Text.Trim = "" Then
                        lb_OKtoContinue = False
                        ls_ErrMsg = "You must enter a " & Session("gs_Project_CusLabels_0") & " ID before generating bills."
                    Else
                        'SCR# 10931 Do not permit generating bills for 'HOLD' projects
                        If Not ls_ProjectFromReminder.Trim = String.Empty Then
                            ls_SQLWhere = " (Project.ProjectID in (" & ls_ProjectFromReminder & ")) "
                        Else
                            ls_SQLWhere = " (Project.ProjectID BETWEEN '" & Replace(txtIDFrom.Text.Trim, "'", "''") & "' AND " & "'" & Replace(txtIDTo.Text.Trim, "'", "''") & "') AND Project.ProjectStatus <> 'Hold' "
                        End If
                    End If


                ' This case selects projects by their own manager, using Project.EmployeeID.
                Case Session("gs_Project_CusLabels_0") & " Manager"

                    If txtIDFrom.Text.Trim = "" Then
                        txtIDFrom.Text = txtIDTo.Text
                    End If

                    If txtIDTo.Text.Trim = "" Then
                        txtIDTo.Text = txtIDFrom.Text
                    End If

                    If txtIDFrom.Text.Trim = "" And txtIDTo.Text.Trim = "" Then
                        lb_OKtoContinue = False
                        ls_ErrMsg = "You must enter an " & Session("gs_Project_CusLabels_0") & " Manager" & " before generating bills."
                    Else
                        'SCR# 10931 Do not permit generating bills for 'HOLD' projects
                        ls_SQLWhere = " (Project.EmployeeID BETWEEN '" & Replace(txtIDFrom.Text.Trim, "'", "''") & "' AND " & "'" & Replace(txtIDTo.Text.Trim, "'", "''") & "') AND Project.ProjectStatus <> 'Hold' "

                    End If

                ' This case selects projects through their client: a project is included when its
                ' Client row's EmployeeID falls in the range.
                Case Session("Client_CustomLabel") & " Manager"

                    If txtIDFrom.Text.Trim = "" Then
                        txtIDFrom.Text = txtIDTo.Text
                    End If

                    If txtIDTo.Text.Trim = "" Then
                        txtIDTo.Text = txtIDFrom.Text
                    End If

                    If txtIDFrom.Text.Trim = "" And txtIDTo.Text.Trim = "" Then
                        lb_OKtoContinue = False
                        ls_ErrMsg = "You must enter an " & Session("Client_CustomLabel") & " Manager" & " before generating bills."
                    Else
                        ls_SQLWhere = " (Project.ClientID IN ( SELECT ClientID FROM Client WHERE EmployeeID BETWEEN '" & Replace(txtIDFrom.Text.Trim, "'", "''") & "' AND " & "'" & Replace(txtIDTo.Text.Trim, "'", "''") & "')) "
                    End If

                ' Contract Type is a fixed label and not a session label.
                Case "Contract Type"

                    If txtIDFrom.Text.Trim = "" Then
                        txtIDFrom.Text = txtIDTo.Text
                    End If

                    If txtIDTo.Text.Trim = "" Then
                        txtIDTo.Text = txtIDFrom.Text
                    End If

                    If txtIDFrom.Text.Trim = "" And txtIDTo.Text.Trim = "" Then
                        lb_OKtoContinue = False
                        ls_ErrMsg = "You must enter Contract Type before generating bills."
                    Else
                        ' Equal bounds use = instead of BETWEEN; for equal bounds both forms
                        ' return the same rows.
                        If txtIDFrom.Text.Trim = txtIDTo.Text.Trim Then
                            ls_SQLWhere = " (Project.ProjectConType = '" & Replace(txtIDFrom.Text.Trim, "'", "''") & "') "
                        Else
                            ls_SQLWhere = " (Project.ProjectConType BETWEEN '" & Replace(txtIDFrom.Text.Trim, "'", "''") & "' AND " & "'" & Replace(txtIDTo.Text.Trim, "'", "''") & "') "
                        End If
                    End If

                ' Each group case goes through a detail table that maps group IDs to members:
                ' ClientGroupDetail by CGID here, ProjectGroupDetail by PGID and
                ' EmployeeGroupDetail by EGID below.
                Case Session("Client_CustomLabel") & " Group"

                    If txtIDFrom.Text.Trim = "" Then
                        txtIDFrom.Text = txtIDTo.Text
                    End If

                    If txtIDTo.Text.Trim = "" Then
                        txtIDTo.Text = txtIDFrom.Text
                    End If

                    If txtIDFrom.Text.Trim = "" And txtIDTo.Text.Trim = "" Then
                        lb_OKtoContinue = False
                        ls_ErrMsg = "You must enter a " & Session("Client_CustomLabel") & " Group before generating bills."
                    Else
                        ls_SQLWhere = " (Project.ClientID IN ( SELECT ClientID FROM ClientGroupDetail WHERE CGID BETWEEN '" & Replace(txtIDFrom.Text.Trim, "'", "''") & "' AND " & "'" & Replace(txtIDTo.Text.Trim, "'", "''") & "')) "
                    End If


                Case Session("gs_Project_CusLabels_0") & " Group" 'SCR# 340

                    If txtIDFrom.Text.Trim = "" Then
                        txtIDFrom.Text = txtIDTo.Text
                    End If

                    If txtIDTo.Text.Trim = "" Then
                        txtIDTo.Text = txtIDFrom.Text
                    End If

                    If txtIDFrom.Text.Trim = "" And txtIDTo.Text.Trim = "" Then
                        lb_OKtoContinue = False
                        ls_ErrMsg = "You must enter a " & Session("gs_Project_CusLabels_0") & " Group before generating bills."
                    Else
                        ls_SQLWhere = " (Project.ProjectID IN ( SELECT ProjectID FROM ProjectGroupDetail WHERE PGID BETWEEN '" & Replace(txtIDFrom.Text.Trim, "'", "''") & "' AND " & "'" & Replace(txtIDTo.Text.Trim, "'", "''") & "')) "
                    End If

                Case Session("gs_Project_CusLabels_0") & " Manager Group" 'SCR# 500 'Rename Controller to  Manager

                    If txtIDFrom.Text.Trim = "" Then
                        txtIDFrom.Text = txtIDTo.Text
                    End If

                    If txtIDTo.Text.Trim = "" Then
                        txtIDTo.Text = txtIDFrom.Text
                    End If

                    If txtIDFrom.Text.Trim = "" And txtIDTo.Text.Trim = "" Then
                        lb_OKtoContinue = False
                        ls_ErrMsg = "You must enter an " & Session("gs_Project_CusLabels_0") & " Group before generating bills."
                    Else
                        ls_SQLWhere = " (Project.EmployeeID IN ( SELECT EmployeeID FROM EmployeeGroupDetail WHERE EGID BETWEEN '" & Replace(txtIDFrom.Text.Trim, "'", "''") & "' AND " & "'" & Replace(txtIDTo.Text.Trim, "'", "''") & "')) "
                    End If


                ' Any View By text that matches none of the labels above ends up here, and no
                ' query runs.
                Case Else
                    lb_OKtoContinue = False
                    ls_ErrMsg = "Please select the appropriate value for the View By box before generating bills."

            End Select

            ' The method leaves here before any retrieval, so the grid's earlier data is left as
            ' it was.
            If Not lb_OKtoContinue Then
                Alert.Show(ls_ErrMsg, "", False, "", Me.Page.Title)
                Exit Sub
            End If

            ' The order matters. Settings load first, then the table is cleared, then bills are
            ' retrieved, and recurring projects are added last, so they join the freshly retrieved
            ' rows and not rows left from an earlier run.
            fp_GetProjSettings(ls_SQLWhere)
            f_dtBillingReview.Clear()
            fp_RetrieveBills(ls_SQLWhere)
            fp_AddRecurringProjects(ls_SQLWhere) 'SCR# 3583
            ' strTempInvNum keeps the value gs_LastInvNum holds once retrieval has finished.
            strTempInvNum = gs_LastInvNum ' SCR 46541 

        Catch ex As Exception
            ' lb_log_exceptions is never assigned, so False is passed.
            gp_LogExceptionHandler(ex, lb_log_exceptions, "")

        Finally

        End Try

    End Sub
    ''' <summary>
    ''' Fills each grid row's retainer box with the smaller of the amount due and the total retainer
    ''' available. That total is the project, client and parent-project availability added together.
    ''' It runs only when the session flag ApplyRetainer_BR and the setting
    ''' FRMBILLREV_AUTOAPPLYRETAINER are both on. After each row it calls txtRetainer_TextChanged
    ''' directly, so that row's dependent figures are recalculated.
    ''' </summary>
    Public Sub subAutoApplyRetainer(Optional lb_AutoAprove As Boolean = False)
        ' If the session key was never set, Nothing compares equal to False, so the method also
        ' exits in that case.
        If Session("ApplyRetainer_BR") = False Then
            Exit Sub
        End If
        Dim ldb_AmtDue As Double
        Dim lb_Percent As Boolean = False
        Dim ldb_ParentWBSRetain As Double = 0
        Dim ldb_ClientRetAvail As Double
        Dim ldb_TotRetAvail As Double
        Dim lcnGlobal As OleDbConnection = Session("cnGlobal")
        ' If the setting is missing, the default "0" is used, which turns auto-apply off.
        If gf_GetSettings(lcnGlobal, "FRMBILLREV_AUTOAPPLYRETAINER", "0", False, "", False) = False Then
            Exit Sub
        End If
        Dim ldb_RetainerAvail As Double
        For i As Integer = 0 To gridBR.Rows.Count - 1
            ' Rows whose fs_BillSched entry is "True" are skipped, and their retainer box is left
            ' as it was.
            If fs_BillSched(i) = "True" Then
                 
            Else
                ' The text is first converted from US number format to the global decimal format.
                ' Parsing with Currency style then accepts currency symbols and thousands
                ' separators.
                If IsDBNull(gf_ConvertUSNumToGlobalDecimal(CType(gridBR.Rows(i).FindControl("txtAmtNextDue"), TextBox).Text)) = False Then
                    ldb_AmtDue = Double.Parse(gf_ConvertUSNumToGlobalDecimal(CType(gridBR.Rows(i).FindControl("txtAmtNextDue"), TextBox).Text), System.Globalization.NumberStyles.Currency)
                Else
                    ldb_AmtDue = 0
                End If
                ' Availability values are stored in session under keys ending in the row index,
                ' for example fs_RetAvail3 for row 3. They must therefore follow the same row
                ' order as the current grid.
                If Session("fs_RetAvail" & i) Is Nothing = False AndAlso IsDBNull(Session("fs_RetAvail" & i)) = False Then
                    ldb_RetainerAvail = Double.Parse(Session("fs_RetAvail" & i), System.Globalization.NumberStyles.Currency)
                Else
                    ldb_RetainerAvail = 0
                End If
                ' The parent-project availability is read from the grid cell text, and the column
                ' is found by its field name.
                If gridBR.Rows(i).Cells(gp_GetCellIndex(gridBR, "ParentProjectRetAvail")).Text Is Nothing = False AndAlso IsDBNull(gridBR.Rows(i).Cells(gp_GetCellIndex(gridBR, "ParentProjectRetAvail")).Text) = False Then
                    ldb_ParentWBSRetain = Double.Parse(gridBR.Rows(i).Cells(gp_GetCellIndex(gridBR, "ParentProjectRetAvail")).Text, System.Globalization.NumberStyles.Currency)
                Else
                    ldb_ParentWBSRetain = 0
                End If
                

                If Session("fs_ClientRetAvail" & i) Is Nothing = False AndAlso IsDBNull(Session("fs_ClientRetAvail" & i)) = False Then
                    ldb_ClientRetAvail = Double.Parse(Session("fs_ClientRetAvail" & i), System.Globalization.NumberStyles.Currency)
                Else
                    ldb_ClientRetAvail = 0
                End If

                ' For example, 100 project, 50 client and 25 parent retainer give 175. An amount
                ' due of 200 then puts 175 in the box, while an amount due of 120 puts 120.
                ldb_TotRetAvail = ldb_RetainerAvail + ldb_ClientRetAvail + ldb_ParentWBSRetain
                'SCR# 15151 Do not apply to zero dollar units
                If ldb_TotRetAvail > 0 Then
                    If ldb_AmtDue > ldb_TotRetAvail Then
                        ' FormatNumber rounds to gs_DecimalPlaces before display.
                        CType(gridBR.Rows(i).FindControl("txtRetainer"), TextBox).Text = FormatNumber(ldb_TotRetAvail, gs_DecimalPlaces)
                    Else
                        CType(gridBR.Rows(i).FindControl("txtRetainer"), TextBox).Text = FormatNumber(ldb_AmtDue, gs_DecimalPlaces)
                    End If
                Else
                    CType(gridBR.Rows(i).FindControl("txtRetainer"), TextBox).Text = FormatNumber("0", gs_DecimalPlaces)
                End If
                ' The handler gets the textbox as sender and Nothing as event args, so it can use
                ' the sender but not the args.
                txtRetainer_TextChanged(CType(gridBR.Rows(i).FindControl("txtRetainer"), TextBox), Nothing)

            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns time and expense units locked by this review session to status N. It then detaches
    ''' every row from the session by clearing BRID. The status updates must run first because they
    ''' find the rows by BRID; if BRID were cleared first, the locked rows could no longer be
    ''' matched.
    ''' </summary>
    Private Sub fp_ChangeLtoN()
        Dim lcnGlobal As OleDbConnection = Session("cnGlobal")
        Dim ls_SQL As String
        Try

            ls_SQL = "UPDATE TimeEntry SET TEBillStatus = 'N' "
            ls_SQL = ls_SQL & "WHERE (TEBillStatus = 'L')"
            ' The GUID literal syntax depends on the provider. Jet compares against {guid {...}},
            ' while the other providers compare BRID with the braced GUID as a quoted string.
            Select Case UCase(Session("gs_DataProvider"))
                Case "JET"
                    ls_SQL = ls_SQL & " AND BRID = {guid {" & Session("BR_SessionGUID").ToString & "}};"
                Case Else
                    ls_SQL = ls_SQL & " AND BRID = '{" & Session("BR_SessionGUID").ToString & "}';"
            End Select
            gf_ExecuteQuery(lcnGlobal, ls_SQL) 'SCR #5946 

            ls_SQL = "UPDATE ExpenseLog SET ELBilled = 'N' "
            ls_SQL = ls_SQL & "WHERE (ELBilled = 'L')"
            Select Case UCase(Session("gs_DataProvider"))
                Case "JET"
                    ls_SQL = ls_SQL & " AND BRID = {guid {" & Session("BR_SessionGUID").ToString & "}};"
                Case Else
                    ls_SQL = ls_SQL & " AND BRID = '{" & Session("BR_SessionGUID").ToString & "}';"
            End Select
            gf_ExecuteQuery(lcnGlobal, ls_SQL) 'SCR #5946 

            ' BRID is cleared on every row of this session, not only on the rows that were locked.
            ls_SQL = "UPDATE TimeEntry SET BRID = NULL "
            Select Case UCase(Session("gs_DataProvider"))
                Case "JET"
                    ls_SQL = ls_SQL & " WHERE BRID = {guid {" & Session("BR_SessionGUID").ToString & "}};"
                Case Else
                    ls_SQL = ls_SQL & " WHERE BRID = '{" & Session("BR_SessionGUID").ToString & "}';"
            End Select
            gf_ExecuteQuery(lcnGlobal, ls_SQL) 'SCR #5946 

            ls_SQL = "UPDATE ExpenseLog SET BRID = NULL "
            Select Case UCase(Session("gs_DataProvider"))
                Case "JET"
                    ls_SQL = ls_SQL & " WHERE BRID = {guid {" & Session("BR_SessionGUID").ToString & "}};"
                Case Else
                    ls_SQL = ls_SQL & " WHERE BRID = '{" & Session("BR_SessionGUID").ToString & "}';"
            End Select
            gf_ExecuteQuery(lcnGlobal, ls_SQL) 'SCR #5946 

        Catch ex As Exception

        Finally

        End Try
    End Sub

   
End Class
