#Region " Imports "
Imports System.Data.OleDb
#End Region

Public Class AssignCheckNo
    Inherits BasePage
    Public AssignChkTable As DataTable = Nothing
#Region "Page Load"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The grid is bound whenever the query string carries FromPayVB=true, not only on the
        ' first load, so a postback that keeps that query string binds it again before the click
        ' handlers run.
        If Request.QueryString("FromPayVB") IsNot Nothing AndAlso Request.QueryString("FromPayVB") = "true" Then
            Call fp_AssignCheckNoVB()
        End If
        ' When the hidden field reports that the window was closed and the postback came from
        ' "deleteCheck", the cancel cleanup runs just as if Cancel had been clicked, so the checks
        ' for that window are deleted.
        If hndWinClosePressed.Value = "True" Then
            If Request.Form(postEventSourceID) = "deleteCheck" Then
                lnkCancel_Click(Nothing, Nothing)
            End If
        End If
    End Sub
#End Region
    Private Sub fp_AssignCheckNoVB()
        Dim Ds As DataTable
        Dim sSQL As String
        Try
            Ds = New DataTable
            sSQL = " SELECT CheckNumber AS [Check Number],CheckDate AS [Check Date],PayeeFullName AS [Payee],Amount,CheckID,CreditAccountID,CheckDetails.APTransactionID "
            sSQL &= "FROM CheckDetails INNER JOIN APTransactionDetails APD ON CheckDetails.APTransactionID=APD.APTransactionID "
            ' The session value goes into the IN list exactly as stored, so it must already be a
            ' comma-separated list of check IDs written in the syntax the current provider
            ' accepts.
            sSQL &= "WHERE APD.TransactionType=" & mdlAP.TransactionType.Check & " AND CheckID IN (" & Session("AssignCheckNo_CheckIDs") & ");"
            Ds = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
            ' The payment account is shown once and then cleared from the session, so a later load
            ' of this page without a new value leaves the label empty.
            lblPaymentAcct.Text = Session("PaymentAccount")
            Session("PaymentAccount") = Nothing

            gridCheck.DataSource = Ds
            gridCheck.DataBind()

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    Private Sub lnkOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkOK.Click
        Try
            hdnOKPressed.Value = "False"
            ' fp_UpdateCheckDetails logs and rethrows any failure, so the catch below logs it a
            ' second time and the window.close script is never registered, which leaves the popup
            ' open.
            fp_UpdateCheckDetails()
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(AssignCheckNo), "RefreshParent", "<script language=Javascript> window.close(); </script>")
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub
    ''' <summary>
    ''' Each grid row produces three updates that share one choice of check number. Manual mode with
    ''' text "1001" writes 1001 to CheckDetails.CheckNumber, APTransactionTable.Ref and
    ''' APTransactionDetails.Ref. Auto mode writes whatever NewCheckNo holds after
    ''' gp_GetSaveCheckNumber. Any other case writes an empty string to all three.
    ''' </summary>
    Private Sub fp_UpdateCheckDetails()
        Dim i As Integer = 0
        Dim sSQL, sCheckNo, sCheckID, sCheckDate, sPayee As String
        Dim NewCheckNo As String
        Try
            ' Columns are read by position: cell 0 holds the check ID, cell 1 the date, cell 4 the
            ' payee and cell 6 the value passed to gp_GetSaveCheckNumber, so reordering the grid
            ' columns changes what gets saved.
            For i = 0 To gridCheck.Rows.Count - 1
                sCheckNo = CType(gridCheck.Rows(i).FindControl("txtCheckNumber"), TextBox).Text
                sCheckDate = gridCheck.Rows(i).Cells(1).Text
                sPayee = gridCheck.Rows(i).Cells(4).Text
                sCheckID = gridCheck.Rows(i).Cells(0).Text
                ' Apostrophes are doubled so that a typed number such as 12'3 stays inside the
                ' quoted SQL literal.
                Dim sCheckNoSql As String = Replace(sCheckNo, "'", "''")
                '---Update CheckDetails table
                sSQL = "UPDATE CheckDetails "
                ' Manual mode with a blank text box does not fall through to auto numbering; it
                ' reaches the Else branch and clears the number.
                If rdManAssignChkNum.Checked AndAlso sCheckNo <> "" Then
                    sSQL &= "SET CheckNumber='" & sCheckNoSql & "',"
                    gp_GetSaveCheckNumber(sCheckNo, False, True, gridCheck.Rows(i).Cells(6).Text)
                ElseIf rdAutoAssignChkNo.Checked Then
                    gp_GetSaveCheckNumber(NewCheckNo, True, True, gridCheck.Rows(i).Cells(6).Text)
                    sSQL &= "SET CheckNumber='" & NewCheckNo & "',"
                Else
                    sSQL &= "SET CheckNumber='',"
                End If
                sSQL &= "CheckDate="
                ' SQL Server takes quoted date literals, while any other provider gets #-delimited
                ' literals.
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    sSQL &= "'" & MakeUSDATE(sCheckDate, False) & "' "
                Else
                    sSQL &= "#" & MakeUSDATE(sCheckDate, False) & "# "
                End If
                If UCase(Session("gs_DataProvider")) <> "SQL" Then
                    ' Non-SQL providers match the GUID through the {guid {...}} escape; SQL Server
                    ' compares it as a quoted string.
                    sSQL &= " WHERE CheckID={guid {" & sCheckID & "}}"
                Else
                    sSQL &= " WHERE CheckID='" & sCheckID & "'"
                End If
                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL)

                '--- Update APTransactionTable table
                sSQL = "UPDATE APTransactionTable "
                If rdManAssignChkNum.Checked AndAlso sCheckNo <> "" Then
                    sSQL &= "SET Ref='" & sCheckNoSql & "' "
                ElseIf rdAutoAssignChkNo.Checked Then
                    sSQL &= "SET Ref='" & NewCheckNo & "'"
                Else
                    sSQL &= "SET Ref='' "
                End If
                If UCase(Session("gs_DataProvider")) <> "SQL" Then
                    sSQL &= " WHERE CheckID={guid {" & sCheckID & "}}"
                Else
                    sSQL &= " WHERE CheckID='" & sCheckID & "'"
                End If
                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL)

                '--- Update APTransactionDetails table
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    sSQL = "UPDATE APD  "
                    If rdManAssignChkNum.Checked AndAlso sCheckNo <> "" Then
                        sSQL &= "SET APD.Ref='" & sCheckNoSql & "' "
                    ElseIf rdAutoAssignChkNo.Checked Then
                        sSQL &= "SET APD.Ref='" & NewCheckNo & "'"
                    Else
                        sSQL &= "SET APD.Ref='' "
                    End If
                    sSQL &= " FROM APTransactionTable AT INNER JOIN APTransactionDetails APD ON AT.APTransactionID=APD.APTransactionID "
                    sSQL &= " WHERE CheckID='" & sCheckID & "'"
                Else
                    sSQL = "UPDATE APTransactionDetails INNER JOIN APTransactionTable ON APTransactionDetails.APTransactionID=APTransactionTable.APTransactionID  "
                    If rdManAssignChkNum.Checked AndAlso sCheckNo <> "" Then
                        sSQL &= "SET APTransactionDetails.Ref='" & sCheckNoSql & "' "
                    ElseIf rdAutoAssignChkNo.Checked Then
                        sSQL &= "SET APTransactionDetails.Ref='" & NewCheckNo & "'"
                    Else
                        sSQL &= "SET APTransactionDetails.Ref='' "
                    End If
                    sSQL &= " WHERE APTransactionTable.CheckID={guid {" & sCheckID & "}}"
                End If
                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL)
            Next
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Throw
        End Try
    End Sub

    Private Sub lnkCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCancel.Click
        Dim sSQL As String = ""
        Dim i As Integer
        Dim APTranID As String = ""
        ' For each row, the rows that share the APTransactionID in cell 2 are deleted from the
        ' details table first, then from the transaction table, then from CheckDetails.
        For i = 0 To gridCheck.Rows.Count - 1
            APTranID = gridCheck.Rows(i).Cells(2).Text
            'Clean up AP tables
            If UCase(Session("gs_DataProvider")) = "JET" Then
                APTranID = " {guid {" & APTranID & "}} "
            Else
                APTranID = " '{" & APTranID & "}' "
            End If
            sSQL = "DELETE  FROM APTransactionDetails WHERE APTransactionID IN (" & APTranID & ");"
            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL)
            sSQL = "DELETE  FROM APTransactionTable WHERE APTransactionID IN (" & APTranID & ");"
            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL)
            sSQL = "DELETE  FROM CheckDetails WHERE APTransactionID IN (" & APTranID & ");"
            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL)
        Next
        hdnOKPressed.Value = "False"
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(AssignCheckNo), "RefreshParent", "<script language=Javascript> window.close(); </script>")
    End Sub
    Private Sub AssignCheckNo_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' The handler returns false, so clicking the help link opens the help page without posting
        ' back.
        lnkHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/Assign_Check_Number.htm',false);return false;")
    End Sub
End Class
