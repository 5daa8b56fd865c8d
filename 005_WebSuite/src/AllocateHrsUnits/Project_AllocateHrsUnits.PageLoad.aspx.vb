' Runs on every request to the page: it first ends the response when the stored session ID no
' longer matches or the allocation permission is off, then creates the shared employee-project
' data object for the configured provider. On the first request it loads combos, security, the
' data table, user settings and custom labels. When opened from the employee page, it also
' switches to that employee's view. Postbacks only set a flag. On every request it then saves the
' calendar settings, focuses the box for the current view and runs any command posted through
' hidden fields or the event argument.
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.SqlServer
Imports System.Globalization
Imports WebSuite.BQWS_BudgetControlData
Imports WebSuite.BQWS_EmployeeProjectData
Imports WebSuite.BQENUMS


Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits BasePage


    Private Property lblExpense As Object

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Response.End stops the page here, so nothing below runs for an expired session or a user
        ' without the permission.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        If (Session("MainSecurity_AllocateHoursAndUnits") = False) Then
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        ' The object is built only while it is Nothing; a provider of "JET" in any letter case
        ' selects Access, and any other value selects SQL.
        If Obj_ProjCtrl2 Is Nothing Then
            If (Session("gs_DataProvider").ToUpper = "JET") Then
                Obj_ProjCtrl2 = New EmployeeProjectData(Session("cnGlobal"), BQWS_DataBaseType.MSAccess)

            Else
                Obj_ProjCtrl2 = New EmployeeProjectData(Session("cnGlobal"), BQWS_DataBaseType.SQL)
            End If
        End If

        mdlWebUI.gp_AddGlobalClientVar(Me.Page)
        fp_ResetViewstates()
        If Not Page.IsPostBack Then
            hdnClosingDate.Value = Session("gs_ClosingDate").ToString()
            If Session("TURN_OFF_AUTOCOMPLETE") Is Nothing Then
                ' The autocomplete setting is looked up once and cached in session, so later loads
                ' skip the lookup.
                Session("TURN_OFF_AUTOCOMPLETE") = CBool(gf_GetSettings(Session("cnGlobal"), "TURN_OFF_AUTOCOMPLETE", "0", True, Session("gs_UserID").ToUpper, False))
            End If
            fp_fillPriorityCombo()
            fp_AllocateHrsAndUnitsSecurity(Session("gs_UserID"))
            fp_FillDataTable()
            fp_ControlAttributes()
            fp_AddDropdownItems()
            chk_Conflict.Checked = gf_GetSettings(Session("cnGlobal"), "CHECK_CONFLICT_ALLOCATE", "0", True, Session("gs_UserID").ToUpper, False)
            chk_Vendor.Checked = gf_GetSettings(Session("cnGlobal"), "CHECK_SHOW_VENDOR_ALLOCATE", "0", True, Session("gs_UserID").ToUpper, False)
            ' Calling the handler with Nothing arguments applies the saved vendor setting as if
            ' the user had ticked the box.
            If chk_Vendor.Checked = True Then
                chk_Vendor_CheckedChanged(Nothing, Nothing)
            End If
            txtPeriodIncluding.Text = Now.Date

            fp_GetCalViewUserSettings()

            ViewState("AllocationViewMode") = "New"
            fp_ImplementCustomLabels()

            ' Incase of Request from Employee Page
            If Request.QueryString("FromEmployee") IsNot Nothing Then
                ' Only the exact string "True" switches the view; the employee ID is placed in the
                ' box before the view handler runs so that handler can use it.
                If Request.QueryString("FromEmployee") = "True" Then
                    txtEmployee.Text = Request.QueryString("EmployeeID")
                    ddViewBy.SelectedValue = Session("gs_Employee_CusLabels_0").ToString()
                    ddViewBy_SelectedIndexChanged(Nothing, Nothing)
                End If
            End If

        Else
            postback.Value = 1
        End If

        ' This runs after the first-load reads, on every request, so the settings just loaded are
        ' written straight back.
        fp_SaveCalViewUserSettings()
        Session("ViewbyReturn") = ddViewBy.Text

        If ddViewBy.Text = Session("gs_Project_CusLabels_0") Then
            txtProject.Focus()
        ElseIf ddViewBy.Text = Session("gs_Employee_CusLabels_0") Then
            txtEmployee.Focus()
        End If

        ' Only the value "1" triggers the update; any other non-empty value does nothing.
        If (Request.Form("hid_UpdateDependentTasks") <> Nothing) Then
            If (Request.Form("hid_UpdateDependentTasks") = "1") Then
                fp_ChangePredecessorTask()
            End If
        End If

        ImgNotifications.Visible = False
        ' Event arguments are compared upper-cased, so either letter case matches.
        If (Request.Form(postEventArgumentID) IsNot Nothing) Then
            If (Request.Form(postEventArgumentID).ToUpper = "GETBUDGETEDHOURS") Then
                fp_getBudgetedHrsToEmpProjData(txtProject.Text, hdnAssociatedBudgetID.Value)
            End If

        End If

        If (Request.Form(postEventArgumentID) IsNot Nothing) Then
            If (Request.Form(postEventArgumentID).ToUpper = "ASSIGNEXISITINGPROJECTDATA") Then
                ' Copying is skipped when the source project box is blank or only spaces.
                If (txtCopyFromProject.Text.Trim <> String.Empty) Then
                    fp_AssignProjectAllocationData(txtCopyFromProject.Text.Trim)
                End If
            End If
        End If
        ' For a short pattern of "M/d/yyyy", lowering gives "m/d/yyyy" and the replace below gives
        ' "m/d/yy".
        currentDateCulture.Value = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
        currentDateCulture.Value = currentDateCulture.Value.Replace("yyyy", "yy")
    End Sub

End Class
End Namespace
