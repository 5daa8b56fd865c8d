' Saves and restores per-user calendar-view and conflict-check settings through gf_WriteSettings
' and gf_GetSettings. Each setting is keyed by a fixed name and the upper-cased session user ID,
' and uses the session's shared OleDb connection. The change handlers either redraw the calendar
' or rebuild the data and refresh.
Imports System.Data.OleDb
Imports System.Math
Imports System.Web.UI.WebControls
Imports System.Web.UI.DataVisualization.Charting
Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits BasePage

    Private Sub chk_Conflict_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chk_Conflict.CheckedChanged

        If chk_Conflict.Checked Then
            ' The checkbox state is stored as the text "1" or "0".
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "CHECK_CONFLICT_ALLOCATE", "1", True, UCase(Session("gs_UserID")), False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "CHECK_CONFLICT_ALLOCATE", "0", True, UCase(Session("gs_UserID")), False)
        End If

    End Sub

    Private Sub fp_SaveCalViewUserSettings()
        ' Selected indexes are saved rather than item values, so reordering the dropdown items
        ' changes what a saved setting selects.
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "CALVIEW_VIEWBY_ALLOCATE", ddViewByCalView.SelectedIndex, True, UCase(Session("gs_UserID")), False)
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "CALVIEW_STARTDATE_ALLOCATE", txtPeriodIncluding.Text.Trim, True, UCase(Session("gs_UserID")), False)
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "CALVIEW_INTERVAL_ALLOCATE", ddInterval.SelectedIndex, True, UCase(Session("gs_UserID")), False)
    End Sub
    Private Sub fp_GetCalViewUserSettings()

        ' The keys here must match those written in fp_SaveCalViewUserSettings; "0" selects the
        ' first item when nothing is stored.
        ddViewByCalView.SelectedIndex = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "CALVIEW_VIEWBY_ALLOCATE", "0", True, Session("gs_UserID").ToUpper, False)
        ddInterval.SelectedIndex = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "CALVIEW_INTERVAL_ALLOCATE", "0", True, Session("gs_UserID").ToUpper, False)
        ' The default is today's date; a saved value is restored as the text the user typed.
        txtPeriodIncluding.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "CALVIEW_STARTDATE_ALLOCATE", Today.Date, True, Session("gs_UserID").ToUpper, False)

    End Sub


	Private Sub ddMode_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddMode.SelectedIndexChanged

        fp_fillCalView()

    End Sub

	Private Sub chkShowActiveProjOnly_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowActiveProjOnly.CheckedChanged

        fp_FillDataTable()

		' The data table is refilled first and the project text cleared, so the refresh runs
		' against the rebuilt data.
		txtProject.Text = ""
		Call lnkRefresh_Click(Nothing, Nothing)
    End Sub


End Class
End Namespace
