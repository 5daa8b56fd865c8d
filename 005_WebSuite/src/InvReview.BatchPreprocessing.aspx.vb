' Decides which checked invoice rows in the review grid can be batch invoiced together. Each
' checked row gets a grouping key, chosen by the option: client ID, project manager, client
' manager or invoice number. Each key is recorded once in IsBatchInvoiceEligible_Client, as True
' if another checked row shares it and False otherwise. Client-manager keys come from a database
' lookup made for each row that is compared, through GetClientManager.
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Partial Public Class InvReview
    Inherits BasePage

    ''' <summary>
    ''' Returns the EmployeeID of the employee linked to the client, found through a join on
    ''' Client.EmployeeID.
    ''' </summary>
    Private Function GetClientManager(ByVal ls_clientID As String) As String
        Dim ls_sql As String

        ls_sql = "SELECT Employee.EmployeeID as ClientEmail "
        ls_sql = ls_sql & "FROM Employee INNER JOIN Client ON Employee.EmployeeID = Client.EmployeeID"
        ls_sql = ls_sql & " WHERE ClientID='"
        ' Doubling single quotes keeps an apostrophe in the client ID inside the SQL string
        ' literal.
        ls_sql = ls_sql & Replace(ls_clientID, "'", "''")
        ls_sql = ls_sql & "';"

        GetClientManager = gf_ExecuteQueryScalar(ls_sql, Session("cnGlobal"))
    End Function

    Protected Sub fp_PreProcessingBatchInvoicing(Optional ByVal strOption As String = "Client")

        Dim lb_eligible As Boolean = False
        Dim li_i, i As Integer
        Dim strOption_Value As String = ""
        Dim strOption_CompareValue As String = ""

        With gridIR
            For li_i = 0 To .Items.Count - 1

                If CType(.Items(li_i).Cells(1).FindControl("chkSelected"), CheckBox).Checked Then

                    strOption_Value = ""

                    ' Invoice numbers are never grouped, so each is recorded as ineligible without
                    ' a scan.
                    If strOption = "Other" Then
                        strOption_Value = CType(.Items(li_i).FindControl("txtInvoiceNo"), TextBox).Text
                        IsBatchInvoiceEligible_Client.Add(strOption_Value, False)
                        Continue For
                    ElseIf strOption = "ClientManager" Then
                        strOption_Value = GetClientManager(.Items(li_i).Cells(gp_GetCellIndex(gridIR, "Client ID")).Text)
                        ' Clients with no manager found all share the key "ClientManager", so they
                        ' group with each other.
                        If strOption_Value = "" Then
                            strOption_Value = "ClientManager"
                        End If
                    ElseIf strOption = "ProjectManager" Then
                        strOption_Value = .Items(li_i).Cells(gp_GetCellIndex(gridIR, "ProjectManager")).Text
                    ElseIf strOption = "Client" Then
                        strOption_Value = .Items(li_i).Cells(gp_GetCellIndex(gridIR, "Client ID")).Text
                    End If

                    ' A key that is already recorded was settled by an earlier row; skipping it
                    ' keeps one entry per key.
                    If IsBatchInvoiceEligible_Client.AllKeys.Contains(strOption_Value) Then
                        Continue For
                    Else
                        '2. Look ahead to see if there's any >1 applicable invoice


                        lb_eligible = False

                        ' Compares against every other selected row in the grid.
                        For i = 0 To .Items.Count - 1
                            ' Skipping the row itself stops it from matching its own key, and
                            ' unchecked rows never count.
                            If li_i <> i AndAlso CType(.Items(i).Cells(1).FindControl("chkSelected"), CheckBox).Checked Then
                                strOption_CompareValue = ""

                                If strOption = "ClientManager" Then
                                    strOption_CompareValue = GetClientManager(.Items(i).Cells(gp_GetCellIndex(gridIR, "Client ID")).Text)
                                    If strOption_CompareValue = "" Then
                                        strOption_CompareValue = "ClientManager"
                                    End If
                                ElseIf strOption = "ProjectManager" Then
                                    strOption_CompareValue = .Items(i).Cells(gp_GetCellIndex(gridIR, "ProjectManager")).Text
                                Else
                                    strOption_CompareValue = .Items(i).Cells(gp_GetCellIndex(gridIR, "Client ID")).Text
                                End If

                                ' If rows 0 and 2 are checked with Client ID "C1", then at row 0
                                ' the scan finds row 2 and records C1 as True, and row 2 is later
                                ' skipped.
                                If strOption_Value = strOption_CompareValue Then
                                    lb_eligible = True
                                    IsBatchInvoiceEligible_Client.Add(strOption_Value, True)
                                    Exit For
                                End If
                            End If
                        Next


                        ' A key with no partner is still recorded, so later rows with it are not
                        ' scanned again.
                        If Not lb_eligible Then
                            IsBatchInvoiceEligible_Client.Add(strOption_Value, False)
                        End If
                    End If

                End If

            Next
        End With


    End Sub
End Class
