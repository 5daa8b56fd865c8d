Imports System.Web
Imports System.Data
Imports System.Drawing.Printing
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine

Partial Module mdlReports

    Public Sub gp_MakeGroupDiscreteDataTable(ByRef pFieldName As String, ByRef pFilterType As String, ByRef pComboOrder As String, ByRef pDataSet As DataSet, ByRef pFrom As String, ByRef pTo As String, ByRef pDetailField As String)
        Dim lo_DT As DataTable
        Dim ls_SQL As String
        Dim ls_Array() As String
        Dim ls_WhereValue As String = ""
        Dim ls_WhereValue_Item As String

        Select Case pFieldName
            Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " Groups"
                ls_SQL = "SELECT ProjectID,-1 AS SEL," & pComboOrder & " AS ComboOrder,0 AS CustomValue,0 As IsNumericValue FROM ProjectGroupDetail WHERE "

                If pFilterType = "Range" Then
                    ls_SQL = ls_SQL & "PGID >='" & Replace(pFrom, "'", "''") & "' And PGID <='" & Replace(pTo, "'", "''") & "';"
                Else
                    ls_Array = pFrom.Split(Chr(254))

                    For Each ls_WhereValue_Item In ls_Array
                        If ls_WhereValue = "" Then
                            ls_WhereValue = "PGID ='" & Replace(ls_WhereValue_Item, "'", "''") & "'"
                        Else
                            ls_WhereValue = ls_WhereValue & "OR PGID ='" & Replace(ls_WhereValue_Item, "'", "''") & "'"
                        End If
                    Next
                    ls_SQL = ls_SQL & ls_WhereValue
                End If

                lo_DT = gf_GetDataTable_NoDataSet(ls_SQL, DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                pDataSet.Tables.Add(lo_DT)
                If pDetailField = "" Then
                    pDetailField = "{Project.ProjectID}"
                End If

            Case HttpContext.Current.Session("Client_CustomLabel") & " Groups"
                ls_SQL = "SELECT ClientID,-1 AS SEL," & pComboOrder & " AS ComboOrder,0 AS CustomValue,0 As IsNumericValue FROM ClientGroupDetail WHERE "

                If pFilterType = "Range" Then
                    ls_SQL = ls_SQL & "CGID >='" & Replace(pFrom, "'", "''") & "' And CGID <='" & Replace(pTo, "'", "''") & "';"
                Else
                    ls_Array = pFrom.Split(Chr(254))

                    For Each ls_WhereValue_Item In ls_Array
                        If ls_WhereValue = "" Then
                            ls_WhereValue = "CGID ='" & Replace(ls_WhereValue_Item, "'", "''") & "'"
                        Else
                            ls_WhereValue = ls_WhereValue & "OR CGID ='" & Replace(ls_WhereValue_Item, "'", "''") & "'"
                        End If
                    Next
                    ls_SQL = ls_SQL & ls_WhereValue
                End If

                lo_DT = gf_GetDataTable_NoDataSet(ls_SQL, DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                pDataSet.Tables.Add(lo_DT)

                If pDetailField = "" Then
                    pDetailField = "{Client.ClientID}"
                End If

            Case HttpContext.Current.Session("Activity_CustomLabel") & " Groups"
                ls_SQL = "SELECT ActivityID,-1 AS SEL," & pComboOrder & " AS ComboOrder,0 AS CustomValue,0 As IsNumericValue FROM ActivityGroupDetail WHERE "

                If pFilterType = "Range" Then
                    ls_SQL = ls_SQL & "AGID >='" & Replace(pFrom, "'", "''") & "' And AGID <='" & Replace(pTo, "'", "''") & "';"
                Else
                    ls_Array = pFrom.Split(Chr(254))

                    For Each ls_WhereValue_Item In ls_Array
                        If ls_WhereValue = "" Then
                            ls_WhereValue = "AGID ='" & Replace(ls_WhereValue_Item, "'", "''") & "'"
                        Else
                            ls_WhereValue = ls_WhereValue & "OR AGID ='" & Replace(ls_WhereValue_Item, "'", "''") & "'"
                        End If
                    Next
                    ls_SQL = ls_SQL & ls_WhereValue
                End If

                lo_DT = gf_GetDataTable_NoDataSet(ls_SQL, DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                pDataSet.Tables.Add(lo_DT)

                If pDetailField = "" Then
                    pDetailField = "{Activity.ActivityID}"
                End If

            Case HttpContext.Current.Session("EC_CustomLabel") & " Groups"

                ls_SQL = "SELECT ExpID,-1 AS SEL," & pComboOrder & " AS ComboOrder,0 AS CustomValue,0 As IsNumericValue FROM ExpenseGroupDetail WHERE "

                If pFilterType = "Range" Then
                    ls_SQL = ls_SQL & "XGID >='" & Replace(pFrom, "'", "''") & "' And XGID <='" & Replace(pTo, "'", "''") & "';"
                Else
                    ls_Array = pFrom.Split(Chr(254))

                    For Each ls_WhereValue_Item In ls_Array
                        If ls_WhereValue = "" Then
                            ls_WhereValue = "XGID ='" & Replace(ls_WhereValue_Item, "'", "''") & "'"
                        Else
                            ls_WhereValue = ls_WhereValue & "OR XGID ='" & Replace(ls_WhereValue_Item, "'", "''") & "'"
                        End If
                    Next
                    ls_SQL = ls_SQL & ls_WhereValue
                End If

                lo_DT = gf_GetDataTable_NoDataSet(ls_SQL, DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                pDataSet.Tables.Add(lo_DT)

                If pDetailField = "" Then
                    pDetailField = "{Expense.ExpID}"
                End If

            Case HttpContext.Current.Session("gs_Employee_CusLabels_0") & " Groups"
                ls_SQL = "SELECT EmployeeID,-1 AS SEL," & pComboOrder & " AS ComboOrder,0 AS CustomValue,0 As IsNumericValue FROM EmployeeGroupDetail WHERE "

                If pFilterType = "Range" Then
                    ls_SQL = ls_SQL & "EGID >='" & Replace(pFrom, "'", "''") & "' And EGID <='" & Replace(pTo, "'", "''") & "';"
                Else
                    ls_Array = pFrom.Split(Chr(254))

                    For Each ls_WhereValue_Item In ls_Array
                        If ls_WhereValue = "" Then
                            ls_WhereValue = "EGID ='" & Replace(ls_WhereValue_Item, "'", "''") & "'"
                        Else
                            ls_WhereValue = ls_WhereValue & "OR EGID ='" & Replace(ls_WhereValue_Item, "'", "''") & "'"
                        End If
                    Next
                    ls_SQL = ls_SQL & ls_WhereValue
                End If

                lo_DT = gf_GetDataTable_NoDataSet(ls_SQL, DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                pDataSet.Tables.Add(lo_DT)

                If pDetailField = "" Then
                    pDetailField = "{Employee.EmployeeID}"
                End If

            Case HttpContext.Current.Session("VNDRCustonLabel") & " Groups"
                ls_SQL = "SELECT EmployeeID,-1 AS SEL," & pComboOrder & " AS ComboOrder,0 AS CustomValue,0 As IsNumericValue FROM EmployeeGroupDetail WHERE "

                If pFilterType = "Range" Then
                    ls_SQL = ls_SQL & "EGID >='" & Replace(pFrom, "'", "''") & "' And EGID <='" & Replace(pTo, "'", "''") & "';"
                Else
                    ls_Array = pFrom.Split(Chr(254))

                    For Each ls_WhereValue_Item In ls_Array
                        If ls_WhereValue = "" Then
                            ls_WhereValue = "EGID ='" & Replace(ls_WhereValue_Item, "'", "''") & "'"
                        Else
                            ls_WhereValue = ls_WhereValue & "OR EGID ='" & Replace(ls_WhereValue_Item, "'", "''") & "'"
                        End If
                    Next
                    ls_SQL = ls_SQL & ls_WhereValue
                End If

                lo_DT = gf_GetDataTable_NoDataSet(ls_SQL, DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                pDataSet.Tables.Add(lo_DT)

                If pDetailField = "" Then
                    pDetailField = "{Employee.EmployeeID}"
                End If

        End Select
    End Sub

    Public Sub gp_InitializeGroupFilters(ByRef ds_GroupsElaborated As DataSet)
        Dim la_Strings() As String

        Dim ls_WorksheetType As String
        Dim ls_Settings As String

        Try
            ls_WorksheetType = gf_GetSettings(DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "GROUPFILTER_SCREEN", "", False, "", False)
            ls_Settings = gf_GetSettings(DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "GROUPFILTER_PARAMS", "", False, "", False)
            la_Strings = ls_Settings.Split(Chr(254))

            Select Case ls_WorksheetType.ToUpper
                Case "REVEIWER"
                    gp_MakeGroupDiscreteDataTable(la_Strings(0), "Range", 1, ds_GroupsElaborated, la_Strings(1), la_Strings(2), "")
            End Select

            gf_WriteSettings(DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "IS_GROUPFILTER", False, False, "", False)
            gf_WriteSettings(DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "GROUPFILTER_SCREEN", "", False, "", False)
            gf_WriteSettings(DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "GROUPFILTER_PARAMS", "", False, "", False)

        Catch ex As Exception
        End Try
    End Sub

    Public Function gf_GetDataTable_NoDataSet(ByVal pSQL As String, ByRef pConn As OleDbConnection) As DataTable
        Dim lo_DT As DataTable = Nothing
        Dim lo_DA As OleDbDataAdapter = Nothing

        Try
            lo_DT = New DataTable
            lo_DA = New OleDbDataAdapter(pSQL, pConn)

            lo_DT.BeginLoadData()
            lo_DA.Fill(lo_DT)
            lo_DT.EndLoadData()

            Return lo_DT

        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False)
            Return Nothing
        Finally
            If Not lo_DA Is Nothing Then
                lo_DA.Dispose()
            End If
        End Try
    End Function

    Public Sub gp_PrintReport(ByVal PRorPV As String, ByVal ls_ReportFile As String, ByVal ls_SelectionFormula As String, ByVal li_FormulaCount As Short, ByVal ls_formulaName() As String, ByVal ls_formulaValue() As String, ByVal emailString As String, ByVal lb_AppendFormula As Boolean, Optional ByVal fs_ArchiveConnectString As String = "", Optional ByVal pShowGroupTree As Boolean = False, Optional ByVal ds As DataSet = Nothing, Optional ByVal pEmailNoPreview As Boolean = False, Optional ByVal pPassParameter As Boolean = False, Optional ByVal pQueryID As String = "", Optional ByVal InvNum As String = "", Optional ByRef pSyncSoftware As String = "")
        Call gp_PrintReportNET(PRorPV, ls_ReportFile, ls_SelectionFormula, li_FormulaCount, ls_formulaName, ls_formulaValue, emailString, lb_AppendFormula, fs_ArchiveConnectString, pShowGroupTree, ds, "", pEmailNoPreview, pPassParameter, pQueryID, Nothing, InvNum, pSyncSoftware, False, "", False)
    End Sub

End Module
