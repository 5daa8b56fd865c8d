' Fills the From/To range selectors of the reviewer page to match the chosen view-by option, and
' is compiled only when NoLicence is not defined. The selected view text picks a lookup category,
' and ff_Build_ddTables returns a DataTable for it. When the session flag reads "False", the
' period options are refilled. Then the page either binds that table to From/To dropdowns or shows
' free-text boxes with list buttons instead.
#If NoLicence Then
#Else

Imports System.Data.OleDb
Imports System.Web
Imports Microsoft.VisualBasic.Strings
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Math
Imports System.Net.Mail
Imports BQAccounting2017
Imports Jayrock.Json
Imports System.Web.UI.WebControls

Partial Public Class Reviewer
    Inherits BasePage

#Region "Event Handling"

    ''' <summary>
    ''' Called when the view-by selection or filter changes; it rebuilds the lookup table on every
    ''' call rather than reusing an earlier one.
    ''' </summary>
    Private Sub fp_FillFromToCombos()
        Try
            Dim dt As New DataTable
            Dim dtTo As New DataTable
            Dim strViewBy As String

            ' Case labels are built at runtime from session custom labels, so a match needs the
            ' combo text to use the same labels; with no match, dt stays the empty table created
            ' above.
            strViewBy = Me.cmbViewBy.SelectedItem.Text

            ' Text and value both come from the ID column, so each dropdown entry shows its own
            ' key, and the returned table must have an ID column for DataBind to work.
            Me.cmbFrom.DataTextField = "ID"
            Me.cmbFrom.DataValueField = "ID"
            Me.cmbTo.DataValueField = "ID"
            Me.cmbTo.DataTextField = "ID"


            ' The checkbox only affects the all, only and project views; the group, client and
            ' class views pass True regardless.
            blnFilter = Me.chkFilters.Checked

            Select Case strViewBy
                ' "Approved By" shares the combined employee and vendor list.
                Case "All " & Session("gs_Employee_CusLabels_0") & "s and " & Session("VNDRCustonLabel") & "s", "Approved By"
                    dt = ff_Build_ddTables("AllEmpAndVen", blnFilter, UCase(Session("gs_UserID")), Session("MaximumRecords"), UCase(Session("gs_DataProvider")), Session("cnGlobal"))
                Case Session("gs_Employee_CusLabels_0") & "s Only"
                    dt = ff_Build_ddTables("EmpOnly", blnFilter, UCase(Session("gs_UserID")), Session("MaximumRecords"), UCase(Session("gs_DataProvider")), Session("cnGlobal"))
                Case Session("VNDRCustonLabel") & "s Only"
                    dt = ff_Build_ddTables("VenOnly", blnFilter, UCase(Session("gs_UserID")), Session("MaximumRecords"), UCase(Session("gs_DataProvider")), Session("cnGlobal"))

                Case Session("gs_Employee_CusLabels_0") & " Groups"
                    dt = ff_Build_ddTables("EmpGroup", True, UCase(Session("gs_UserID")), Session("MaximumRecords"), UCase(Session("gs_DataProvider")), Session("cnGlobal"))
                Case Session("VNDRCustonLabel") & " Groups"
                    dt = ff_Build_ddTables("VenGroup", True, UCase(Session("gs_UserID")), Session("MaximumRecords"), UCase(Session("gs_DataProvider")), Session("cnGlobal"))




                    'Skipping the Syst Cust. Sales Rep, 
                Case Session("gs_Project_CusLabels_0") & "s"
                    dt = ff_Build_ddTables("Projects", blnFilter, (UCase(Session("gs_UserID"))), Session("MaximumRecords"), (UCase(Session("gs_DataProvider"))), Session("cnGlobal"))
                Case Session("gs_Project_CusLabels_0") & " Groups"
                    dt = ff_Build_ddTables("ProjectGroups", True, (UCase(Session("gs_UserID"))), Session("MaximumRecords"), (UCase(Session("gs_DataProvider"))), Session("cnGlobal"))


                Case Session("Client_CustomLabel") & "s"
                    dt = ff_Build_ddTables("Client", True, (UCase(Session("gs_UserID"))), Session("MaximumRecords"), (UCase(Session("gs_DataProvider"))), Session("cnGlobal"))

                Case Session("Client_CustomLabel") & " Groups"
                    dt = ff_Build_ddTables("ClientGroups", True, (UCase(Session("gs_UserID"))), Session("MaximumRecords"), (UCase(Session("gs_DataProvider"))), Session("cnGlobal"))

                Case "Class"
                    dt = ff_Build_ddTables("Class", True, (UCase(Session("gs_UserID"))), Session("MaximumRecords"), (UCase(Session("gs_DataProvider"))), Session("cnGlobal"))

            End Select

            ' Nothing below runs unless the session value compares equal to the string "False".
            If Session("SessionExpired") = "False" Then

                gp_FillDateRangeOptionsReviewer(cmbPeriod)

                '13-'Period (Selection criteria change- trigger event)
                If (Me.cmbViewBy.SelectedIndex = 3 Or Me.cmbViewBy.SelectedIndex = 4 Or Me.cmbViewBy.SelectedIndex = 6 Or Me.cmbViewBy.SelectedIndex = 10) Then
                    Me.cmbFrom.Visible = True
                    Me.cmbTo.Visible = True
                    Me.txtTo.Visible = False
                    Me.txtFrom.Visible = False
                    Me.imgListFrom.Visible = False
                    Me.imgListTo.Visible = False

                    ' Both dropdowns share one table, so From and To offer the same list of IDs.
                    Me.cmbFrom.DataSource = dt
                    Me.cmbFrom.DataBind()
                    Me.cmbTo.DataSource = dt
                    Me.cmbTo.DataBind()

                    Me.cmbFrom.Focus()
                Else
                    Me.txtTo.Visible = True
                    Me.txtFrom.Visible = True
                    Me.cmbFrom.Visible = False
                    Me.cmbTo.Visible = False
                    Me.imgListFrom.Visible = True
                    Me.imgListTo.Visible = True

                    ' Clearing items and resetting the selection removes entries left from an
                    ' earlier dropdown view while the text boxes are in use.
                    Me.cmbFrom.Items.Clear()
                    Me.cmbTo.Items.Clear()

                    Me.cmbFrom.SelectedIndex = -1
                    Me.cmbTo.SelectedIndex = -1


                    Me.txtFrom.Focus()
                End If

            End If

        Catch Ex As Exception
            ' Errors are logged and not rethrown, so the controls can be left partly switched.
            gp_LogExceptionHandler(Ex, False, "")
        End Try
    End Sub

#End Region

End Class

#End If
