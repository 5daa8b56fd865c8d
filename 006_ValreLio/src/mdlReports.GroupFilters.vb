Imports System.Web
Imports System.Data
Imports System.Drawing.Printing
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine

Partial Module mdlReports

    ''' <summary>
    ''' Reads a pending group-filter request from two settings, builds a discrete filter table when
    ''' the screen type matches, then clears the request. Every settings call uses the
    ''' OleDbConnection stored in the session under "cnGlobal". gp_PrintReport passes its arguments
    ''' to gp_PrintReportNET, with fixed values for the arguments it does not expose.
    ''' </summary>
    Public Sub gp_InitializeGroupFilters(ByRef ds_GroupsElaborated As DataSet)
        Dim la_Strings() As String

        Dim ls_WorksheetType As String
        Dim ls_Settings As String

        Try
            ls_WorksheetType = gf_GetSettings(DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "GROUPFILTER_SCREEN", "", False, "", False)
            ls_Settings = gf_GetSettings(DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "GROUPFILTER_PARAMS", "", False, "", False)
            ' Parts are separated by Chr(254). The "REVEIWER" case reads three parts, so fewer
            ' makes the index throw, and the Catch then skips the resets below.
            la_Strings = ls_Settings.Split(Chr(254))

            ' ToUpper makes the match ignore case. Any other screen type builds nothing but still
            ' clears the settings.
            Select Case ls_WorksheetType.ToUpper
                Case "REVEIWER"
                    gp_MakeGroupDiscreteDataTable(la_Strings(0), "Range", 1, ds_GroupsElaborated, la_Strings(1), la_Strings(2), "")
            End Select

            ' Resetting the flag and both settings leaves no pending request for the next call.
            gf_WriteSettings(DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "IS_GROUPFILTER", False, False, "", False)
            gf_WriteSettings(DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "GROUPFILTER_SCREEN", "", False, "", False)
            gf_WriteSettings(DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "GROUPFILTER_PARAMS", "", False, "", False)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' An empty string, Nothing and False are passed for the gp_PrintReportNET arguments this
    ''' overload has no parameters for.
    ''' </summary>
    Public Sub gp_PrintReport(ByVal PRorPV As String, ByVal ls_ReportFile As String, ByVal ls_SelectionFormula As String, ByVal li_FormulaCount As Short, ByVal ls_formulaName() As String, ByVal ls_formulaValue() As String, ByVal emailString As String, ByVal lb_AppendFormula As Boolean, Optional ByVal fs_ArchiveConnectString As String = "", Optional ByVal pShowGroupTree As Boolean = False, Optional ByVal ds As DataSet = Nothing, Optional ByVal pEmailNoPreview As Boolean = False, Optional ByVal pPassParameter As Boolean = False, Optional ByVal pQueryID As String = "", Optional ByVal InvNum As String = "", Optional ByRef pSyncSoftware As String = "")
        Call gp_PrintReportNET(PRorPV, ls_ReportFile, ls_SelectionFormula, li_FormulaCount, ls_formulaName, ls_formulaValue, emailString, lb_AppendFormula, fs_ArchiveConnectString, pShowGroupTree, ds, "", pEmailNoPreview, pPassParameter, pQueryID, Nothing, InvNum, pSyncSoftware, False, "", False)
    End Sub

End Module
