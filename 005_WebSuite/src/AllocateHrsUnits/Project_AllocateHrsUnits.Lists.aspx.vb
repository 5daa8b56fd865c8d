' Loads the lookup data for the hours-and-units allocation page, fills its predecessor-task and
' priority dropdowns, and applies the user's permissions to its controls. fp_FillDataTable stores
' the project, activity and employee/vendor tables in the session keys ProjCtrl2Proj, ProjCtrl2Act
' and ProjCtrl2EV, and builds the last one through fp_GetEmpVenWithGroups. It reads the
' Allocate_EmployeeControl and Allocate_AllowViewAllProjects session flags, which
' fp_AllocateHrsAndUnitsSecurity writes, so those flags reflect the user's permissions only after
' that method has run. The SQL is built per provider because Jet (Access) and SQL Server differ in
' null handling, string functions and GUID literals. Every query runs on the shared
' OleDbConnection held in Session("cnGlobal").
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports WebSuite.BQENUMS

Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits BasePage

#Region " private Sub fp_FillDataTable() "

    Private Sub fp_FillDataTable()
        Dim objGetDataTbl As AJAXEngine.GetDataTables = Nothing
        ' Any provider value other than "JET" is treated as SQL Server.
        If Session("gs_DataProvider").ToUpper = "JET" Then
            objGetDataTbl = New AJAXEngine.GetDataTables(DirectCast(Session("cnGlobal"), OleDbConnection), BQWS_DataBaseType.MSAccess)
        Else
            objGetDataTbl = New AJAXEngine.GetDataTables(DirectCast(Session("cnGlobal"), OleDbConnection), BQWS_DataBaseType.SQL)
        End If

        ' Each project appears as its ID and name joined by " |. ", for example "P100 |. Office".
        objGetDataTbl.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
        ' There are three cases: viewing by employee gives the controlled projects for the
        ' selected ID, non-supervisors get projects limited by their permission flags, and the
        ' supervisor gets the whole Projects table. The checkbox chooses between ActiveAndPending
        ' and All.
        If ddViewBy.Text = Session("gs_Employee_CusLabels_0").ToString Then
            ' In employee view the value stored under ProjIdSelecte is passed as the current
            ' employee ID.
            objGetDataTbl.CurrentEmployeeID = Convert.ToString(Session("ProjIdSelecte")).Trim
            Session("ProjCtrl2Proj") = objGetDataTbl.GetDataTable(BQWS_TableName.ControlProject, If(chkShowActiveProjOnly.Checked, BQWS_Status.ActiveAndPending, BQWS_Status.All), BQWS_CallingPage.ProjectControl, "", 999, True)
        ElseIf Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
            objGetDataTbl.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
            objGetDataTbl.CurrentEmployeeID = txtEmployee.Text.Trim
            objGetDataTbl.CurrentUserLoggedIn = Session("gs_UserID").ToString
            ' These two flags come from fp_AllocateHrsAndUnitsSecurity.
            objGetDataTbl.SkipEmployeeControl = Session("Allocate_EmployeeControl")
            objGetDataTbl.RestrictToManager = Session("Allocate_AllowViewAllProjects")
            Session("ProjCtrl2Proj") = objGetDataTbl.GetDataTable(BQWS_TableName.ControlProject, If(chkShowActiveProjOnly.Checked, BQWS_Status.ActiveAndPending, BQWS_Status.All), BQWS_CallingPage.ProjectControl, "", 999, True)
        Else
            Session("ProjCtrl2Proj") = objGetDataTbl.GetDataTable(BQWS_TableName.Projects, If(chkShowActiveProjOnly.Checked, BQWS_Status.ActiveAndPending, BQWS_Status.All), BQWS_CallingPage.None, "", 999, True)
        End If

        ' A missing selection becomes an empty string, so the ToString calls below do not meet
        ' Nothing.
        If Session("ProjIdSelecte") IsNot Nothing Then
            objGetDataTbl.CurrentProjectID = Session("ProjIdSelecte").ToString.Trim
        Else
            Session("ProjIdSelecte") = String.Empty
        End If

        ' Project control is switched on when gf_GetProjectCtrlItems, called with 1 and the
        ' selected ID, returns non-blank text.
        If gf_GetProjectCtrlItems(1, Session("ProjIdSelecte").ToString.Trim, DirectCast(Session("cnGlobal"), OleDbConnection)).Trim <> "" Then
            objGetDataTbl.ProjectControl = True
        Else
            objGetDataTbl.ProjectControl = False
        End If

        objGetDataTbl.GetAllEmployeeData = True

        ' The entry boxes are cleared so that values from an earlier selection do not carry into
        ' the reloaded lists.
        txtActivity.Text = String.Empty
        txtEmployee.Text = String.Empty
        txtControlUnits.Text = String.Empty
        txtControlUnits.Text = String.Empty

        lnkSave.Enabled = True

        ' Non-supervisors get the activity list scoped to the selected project and the logged-in
        ' user. SkipEmployeeControl is forced False only when the stored flag compares equal to
        ' "False".
        If Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
            objGetDataTbl.CurrentProjectID = Session("ProjIdSelecte").ToString.Trim
            objGetDataTbl.CurrentUserLoggedIn = Session("gs_UserID").ToString
            If Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                If Session("Allocate_EmployeeControl") = "False" Then

                    objGetDataTbl.SkipEmployeeControl = False

                End If
            Else
                objGetDataTbl.SkipEmployeeControl = True
            End If
            ' Only active items are loaded. Both branches load the same two tables and differ only
            ' in order.
            Session("ProjCtrl2Act") = objGetDataTbl.GetDataTable(BQWS_TableName.Items, BQWS_Status.Active, BQWS_CallingPage.ProjectControl, "", 999, True)
            Session("ProjCtrl2EV") = fp_GetEmpVenWithGroups()
        Else
            Session("ProjCtrl2EV") = fp_GetEmpVenWithGroups()
            Session("ProjCtrl2Act") = objGetDataTbl.GetDataTable(BQWS_TableName.Items, BQWS_Status.Active, BQWS_CallingPage.ProjectControl, "", 999, True)
        End If
    End Sub

#End Region

    'Fill the Predecessor Combo
    Private Sub fp_fillPredecessorCombo(ByVal pID As String, Optional ByVal lb_OnNew As Boolean = False)
        ' The list holds every task row for the chosen project or employee, plus the rows those
        ' tasks name as predecessors. When an existing line is being edited, that line and the IDs
        ' gathered in tmpFilter are left out.
        Dim myDt As DataTable = Nothing
        Dim dtRow As DataRow = Nothing
        ' Any failure is swallowed by the empty Catch, and the dropdown is then left unbound for
        ' this call.
        Try
            ' An empty ID returns before any query runs.
            If pID = "" Then Exit Sub

            Dim tmpSQL As String
            Dim tmpFilter As String = ""
            Dim strParentSQL As String
            Dim tmpLineID As String
            Dim lo_LineGuid As System.Guid
            ' The current line's ID is used for exclusion only when it parses as a GUID, so a
            ' blank or non-GUID value skips the exclusion.
            If Me.ViewState("lineID") IsNot Nothing AndAlso Not Me.ViewState("lineID") = "" AndAlso System.Guid.TryParse(Me.ViewState("lineID").ToString, lo_LineGuid) Then
                ' SQL Server takes the GUID as a quoted string, while Jet needs the {guid {...}}
                ' literal form.
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    tmpLineID = "'" & Me.ViewState("lineID") & "'"
                Else
                    tmpLineID = "{guid {" & Me.ViewState("lineID") & "}}"
                End If
                ' tmpFilter, as filled by fp_GetTaskIDsRecursively, gets the current line's ID
                ' appended to form the comma-separated NOT IN list.
                fp_GetTaskIDsRecursively(tmpLineID, tmpFilter)
                If tmpFilter = "" Then
                    tmpFilter &= tmpLineID
                Else
                    tmpFilter = tmpFilter & "," & tmpLineID
                End If
            End If
            Dim tmpField As String
            ' The view-by choice decides whether pID is matched against ProjectID or EmployeeID.
            If ddViewBy.SelectedValue = Session("gs_Project_CusLabels_0").ToString Then
                tmpField = "ProjectID"
            Else
                tmpField = "EmployeeID"
            End If
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' The UNION joins the rows for pID with the rows their PredecessorTask points to,
                ' so predecessors that belong to other projects or employees still appear.
                strParentSQL = "SELECT * FROM ("
                strParentSQL &= "SELECT LineID,ProjectID,EmployeeID,ID,Units,[Description],StartDate,EndDate,PredecessorTask,PercentComplete,"
                ' STR pads to ten characters and, without a decimals argument, rounds to a whole
                ' number. REPLACE strips the padding, so 7.5 units shows as "8". Single quotes in
                ' pID are doubled.
                strParentSQL &= "(ProjectID + ' | ' + EmployeeID+ ' | ' +ID+ ' | ' + REPLACE(str(units),' ','')) AS TaskID FROM EmployeeProjectData where " & tmpField & " ='" & pID.Replace("'", "''") & "' "
                strParentSQL &= " UNION "
                strParentSQL &= " SELECT e1.LineID,e1.ProjectID,e1.EmployeeID,e1.ID,e1.Units,e1.[Description],e1.StartDate,e1.EndDate,e1.PredecessorTask,e1.PercentComplete,"
                strParentSQL &= " (ProjectID + ' | ' + EmployeeID+ ' | ' +ID+ ' | ' + REPLACE(str(units),' ','')) AS TaskID from EmployeeProjectData  e1 "
                strParentSQL &= " INNER JOIN (SELECT PredecessorTask FROM EmployeeProjectData where " & tmpField & " ='" & pID.Replace("'", "''") & "' "
                strParentSQL &= ")x ON x.predecessortask=e1.lineid "
                ' A new entry, or one with nothing to exclude, keeps every row.
                If lb_OnNew OrElse tmpFilter = "" Then
                    strParentSQL &= ")A;"
                Else
                    strParentSQL &= ")A WHERE A.lineid NOT IN(" & tmpFilter & ");"
                End If
            Else
                strParentSQL = "SELECT * FROM ("
                ' This is the Jet form: Description has no brackets, and Str is not trimmed, so a
                ' positive value keeps its leading sign space, for example " 8".
                strParentSQL &= "SELECT LineID,ProjectID,EmployeeID,ID,Units,Description,StartDate,EndDate,PredecessorTask,PercentComplete,"
                strParentSQL &= "(ProjectID + ' | ' + EmployeeID+ ' | ' +ID+ ' | ' + str(units)) AS TaskID FROM EmployeeProjectData where " & tmpField & " ='" & pID.Replace("'", "''") & "' "
                strParentSQL &= " UNION "
                strParentSQL &= " SELECT e1.LineID,e1.ProjectID,e1.EmployeeID,e1.ID,e1.Units,e1.Description,e1.StartDate,e1.EndDate,e1.PredecessorTask,e1.PercentComplete,"
                strParentSQL &= " (ProjectID + ' | ' + EmployeeID+ ' | ' +ID+ ' | ' + str(units)) AS TaskID from EmployeeProjectData  e1 "
                strParentSQL &= " INNER JOIN (SELECT PredecessorTask FROM EmployeeProjectData where " & tmpField & " ='" & pID.Replace("'", "''") & "' "
                strParentSQL &= ")x ON x.predecessortask=e1.lineid "
                If lb_OnNew OrElse tmpFilter = "" Then
                    strParentSQL &= ")A;"
                Else
                    strParentSQL &= ")A WHERE A.lineid NOT IN(" & tmpFilter & ");"
                End If
            End If

            myDt = gf_GetDataTable2(DirectCast(Session("cnGlobal"), OleDbConnection), strParentSQL, True)
            ddPredecessorTask.DataSource = myDt
            ' The blank row at index 0 gives the list an empty first choice. Column 10 is TaskID,
            ' the eleventh selected column counting from LineID at 0.
            dtRow = myDt.NewRow
            dtRow(10) = ""
            myDt.Rows.InsertAt(dtRow, 0)
            ddPredecessorTask.DataTextField = "TaskID"
            ddPredecessorTask.DataValueField = "LineID"
            ddPredecessorTask.DataBind()
        Catch ex As Exception
        Finally
            ' The table is disposed after DataBind, which has already copied the rows into list
            ' items.
            If myDt IsNot Nothing Then myDt.Dispose()
            If myDt IsNot Nothing Then myDt = Nothing
            If myDt IsNot Nothing Then dtRow = Nothing
        End Try

    End Sub

#Region "Fill Priority Combo"

    ''' <summary>
    ''' The key is the stored value and the text is what the user sees, so choosing "High" stores
    ''' "80". The blank first entry is selected by default.
    ''' </summary>
    Private Sub fp_fillPriorityCombo()
        Dim lo_DictionaryStatus As New Dictionary(Of String, String)
        lo_DictionaryStatus.Add("", "")
        lo_DictionaryStatus.Add("100", "Urgent")
        lo_DictionaryStatus.Add("80", "High")
        lo_DictionaryStatus.Add("60", "Medium")
        lo_DictionaryStatus.Add("40", "Low")
        ddPriority.DataSource = Nothing
        ddPriority.DataSource = lo_DictionaryStatus
        ddPriority.DataValueField = "Key"
        ddPriority.DataTextField = "Value"
        ddPriority.DataBind()
        ddPriority.SelectedIndex = 0

    End Sub

#End Region

    'The Clients Maintains Security 
    Private Sub fp_AllocateHrsAndUnitsSecurity(ByVal UID As String)
        ' New Byte(10) gives eleven flags, indices 0 to 10. Each starts at 1, meaning allowed, and
        ' the string "1" converts to the byte 1.
        Dim li_i As Short
        Dim lby_Permissions() As Byte = New Byte(10) {}
        For li_i = 0 To lby_Permissions.Length - 1
            lby_Permissions(li_i) = "1"
        Next
        Me.ViewState("AllowAddNew") = True

        ' The supervisor, or any user when security is off, gets every right and leaves before any
        ' control is disabled.
        If Session("gs_UserID").ToUpper = "SUPERVISOR" Or Session("gb_SecurityOn") = False Then
            'System Admin(s)
            lby_Permissions(0) = 1
            lby_Permissions(1) = 1
            lby_Permissions(2) = 1
            lby_Permissions(3) = 1
            lby_Permissions(4) = 1
            lby_Permissions(5) = 1
            lby_Permissions(6) = 1
            lby_Permissions(7) = 1
            lby_Permissions(8) = 1
            lby_Permissions(9) = 1
            lby_Permissions(10) = 1
            Session("Allocate_EmployeeControl") = True
            Session("Allocate_AllowViewAllProjects") = True
            Me.ViewState("Allocate_Allow_Access_To_ All_Emp") = True
            Me.ViewState("Allocate_Update_PercentComplete") = True
            Me.ViewState("Allocate_Update_Memo") = True
            Me.ViewState("Allocate_Allow_Access_To_ Notifications") = True
            Exit Sub
        Else
            ' The settings come back as a pipe-delimited string of single-digit flags.
            Dim ls_Permissions As String = gf_GetSecuritySettings(54, UID, DirectCast(Session("cnGlobal"), OleDbConnection), True, False)
            ' Empty fields become 1. Replace does not rescan what it inserts, so "|||" becomes
            ' "|1||" on the first pass and "|1|1|" on the second, which is why the call repeats.
            ls_Permissions = ls_Permissions.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
            Try ' Permissions
                ' Mid from position 2 with length minus 2 drops the first and last characters, so
                ' "|1|0|1|" becomes "1|0|1".
                If Left(ls_Permissions, 1) = "|" Then
                    ls_Permissions = Mid(ls_Permissions, 2, ls_Permissions.Length - 2)
                End If
                Dim li_Position As Short
                ' Stepping by 2 reads the digit at offsets 0, 2, 4 and so on. When more than
                ' eleven flags arrive, the extra assignments throw on the array bound, and the
                ' errors are discarded.
                For li_i = 0 To Len(Trim(ls_Permissions)) - 1 Step 2 ' Loop through each character - skipping the |
                    Try
                        lby_Permissions(li_Position) = "1"
                    Catch
                    End Try
                    Try
                        ' The one-character string converts to the byte 0 or 1.
                        lby_Permissions(li_Position) = ls_Permissions.Substring(li_i, 1)  ' Put the permissions into an array to reference - Set the viewstate permission settings
                    Catch
                    End Try
                    li_Position += 1
                Next
            Catch ex As Exception
            End Try
        End If

        If Session("gb_SecurityOn") = True Then
            ' Without flag 0 the page writes the permission message and ends the response, so
            ' nothing after this runs.
            If lby_Permissions(0) = 0 Then
                Response.Write(gs_SecurityPermissionMessage)
                Response.End()
            End If

            ' Flag 1 controls adding. It disables New and Save and records the denial in the
            ' hidden field and in ViewState.
            If lby_Permissions(1) = 0 Then
                lnkNew.Enabled = False
                Me.hdnAllowAddNew.Value = "0"
                lnkSave.Enabled = False
                Me.ViewState("AllowAddNew") = False
            End If

            ' Flag 2 controls updating, and it also sets the hidden Gantt-update field to "false".
            If lby_Permissions(2) = 0 Then
                lnkUpdate.Enabled = False
                Me.hdnAllowUpdateGant.Value = "false"
            End If

            If lby_Permissions(3) = 0 Then
                lnkDelete.Enabled = False
            End If

            ' Flag 4 disables every print link.
            If lby_Permissions(4) = 0 Then
                lnkPrint.Enabled = False
                lnkPrintAllocation1.Enabled = False
                lnkPrintAllocation2.Enabled = False
                lnkPrintAllocation3.Enabled = False
            End If

            ' Flags 5 and 6 go to session because fp_FillDataTable reads them back as
            ' RestrictToManager and SkipEmployeeControl.
            If lby_Permissions(5) = 0 Then
                Session("Allocate_AllowViewAllProjects") = False
            Else
                Session("Allocate_AllowViewAllProjects") = True
            End If

            If lby_Permissions(6) = 0 Then
                Session("Allocate_EmployeeControl") = False
            Else
                Session("Allocate_EmployeeControl") = True
            End If

            ' Flags 7 to 10 go to ViewState. Two of these keys contain a space, and any reader
            ' must use the exact same key.
            If lby_Permissions(7) = 0 Then
                Me.ViewState("Allocate_Allow_Access_To_ All_Emp") = False
            Else
                Me.ViewState("Allocate_Allow_Access_To_ All_Emp") = True
            End If

            If lby_Permissions(8) = 0 Then
                Me.ViewState("Allocate_Update_PercentComplete") = False
            Else
                Me.ViewState("Allocate_Update_PercentComplete") = True
            End If


            If lby_Permissions(9) = 0 Then
                Me.ViewState("Allocate_Update_Memo") = False
            Else
                Me.ViewState("Allocate_Update_Memo") = True
            End If


            If lby_Permissions(10) = 0 Then
                Me.ViewState("Allocate_Allow_Access_To_ Notifications") = False
            Else
                Me.ViewState("Allocate_Allow_Access_To_ Notifications") = True
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns a Data table containing both Employees, Vendors and Employee Groups
    ''' </summary>
    ''' <returns>DataTable</returns>
    Private Function fp_GetEmpVenWithGroups() As DataTable
        ' Each row has a single ID column, either "EmployeeID |. First Last |. EMP" (or VEN) or
        ' "EGID |. Name |. IsGroup".
        Dim ls_Sql As String
        Dim lb_ControlON As Boolean
        Dim ls_EmployeeProjectControlCount As String = String.Empty
        ls_Sql = ""

        ' Employees are limited to the ControlType 1 rows in ProjectControl only when a project is
        ' entered, its control is on, and at least one such row exists.
        lb_ControlON = gf_IsProjectControlON(txtProject.Text.Trim, DirectCast(Session("cnGlobal"), OleDbConnection))
        If Not txtProject.Text.Trim = String.Empty And lb_ControlON Then
            ls_EmployeeProjectControlCount = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 1 AND ProjectID ='" & txtProject.Text.Trim.Replace("'", "''") & "'", DirectCast(Session("cnGlobal"), OleDbConnection))
        Else
            ' Assigning 0 to the string gives "0", which the checks below compare against.
            ls_EmployeeProjectControlCount = 0
        End If

        ' With the vendor box checked, every active Employee row, whatever its IsSub value, is
        ' returned together with all groups not marked inactive.
        If chk_Vendor.Checked = True Then 'Get just vendors
            If Session("gs_DataProvider").ToUpper = "JET" Then
                ' Jet uses iif(isnull()) and IIf where SQL Server uses ISNULL and CASE. An IsSub
                ' value of -1 is labelled VEN.
                ls_Sql = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + IIf(Employee.IsSub=-1,'VEN','EMP') as ID FROM Employee WHERE ((Status = 'Active' ))"
                If ls_EmployeeProjectControlCount <> "0" Then
                    ls_Sql &= " AND EmployeeID IN("
                    ls_Sql &= " SELECT ControlID FROM ProjectControl WHERE ControlType= 1 AND ProjectID='" & txtProject.Text.Trim.Replace("'", "''") & "'"
                    ls_Sql &= ") "
                End If
                ls_Sql &= "  UNION SELECT   EGID + ' |. ' + EGName  + ' |. ' + 'IsGroup' AS ID FROM EmployeeGroup    "
            Else
                ls_Sql = "SELECT EmployeeID + ' |. ' + ISNULL(EmpFName,'') + ' ' + ISNULL(EmpLName,'') + ' |. ' + (CASE WHEN (Employee.IsSub=-1) THEN 'VEN' ELSE 'EMP' END) as ID FROM Employee WHERE ((Status = 'Active' ))"
                If ls_EmployeeProjectControlCount <> "0" Then
                    ls_Sql &= " AND EmployeeID IN("
                    ls_Sql &= " SELECT ControlID FROM ProjectControl WHERE ControlType= 1 AND ProjectID='" & txtProject.Text.Trim.Replace("'", "''") & "'"
                    ls_Sql &= ") "
                End If
                ls_Sql &= "  UNION SELECT   EGID + ' |. ' + EGName  + ' |. ' + 'IsGroup' AS ID FROM EmployeeGroup    "
            End If

            ' This WHERE follows the UNION, so it filters only the EmployeeGroup select.
            ls_Sql &= "WHERE IsInActive  <> -1 "
        ElseIf chk_Vendor.Checked = False Then
            If Session("gs_DataProvider").ToUpper = "JET" Then
                ' The condition matches active rows whose IsSub is 0 or null, or any row whose
                ' VendorType is not 0 or is null.
                ls_Sql = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + IIf(Employee.IsSub=-1,'VEN','EMP') as ID FROM Employee WHERE ((Status = 'Active' AND (IsSub = 0 OR IsSub IS NULL) OR (VendorType <>" & 0 & " OR VendorType IS NULL))) "
                If ls_EmployeeProjectControlCount <> "0" Then
                    ls_Sql &= " AND EmployeeID IN("
                    ls_Sql &= " SELECT ControlID FROM ProjectControl WHERE ControlType= 1 AND ProjectID='" & txtProject.Text.Trim.Replace("'", "''") & "'"
                    ls_Sql &= ") "
                End If
                ' Vendor groups are left out of this list, and the later AND IsInActive extends
                ' the same group WHERE.
                ls_Sql &= " UNION SELECT   EGID + ' |. ' + EGName  + ' |. ' + 'IsGroup' AS ID FROM EmployeeGroup WHERE IsVendorGroup <> -1   "
            Else
                ls_Sql = "SELECT EmployeeID + ' |. ' + ISNULL(EmpFName,'') + ' ' + ISNULL(EmpLName,'')  + ' |. ' + (CASE WHEN (Employee.IsSub=-1) THEN 'VEN' ELSE 'EMP' END) as ID FROM Employee WHERE ((Status = 'Active' AND (IsSub = 0 OR IsSub IS NULL) OR (VendorType <>" & 0 & " OR VendorType IS NULL))) "
                If ls_EmployeeProjectControlCount <> "0" Then
                    ls_Sql &= " AND EmployeeID IN("
                    ls_Sql &= " SELECT ControlID FROM ProjectControl WHERE ControlType= 1 AND ProjectID='" & txtProject.Text.Trim.Replace("'", "''") & "'"
                    ls_Sql &= ") "
                End If
                ls_Sql &= " UNION SELECT   EGID + ' |. ' + EGName  + ' |. ' + 'IsGroup' AS ID FROM EmployeeGroup WHERE IsVendorGroup <> -1   "
            End If

            ls_Sql &= "AND IsInActive  <> -1 "
        End If


        ' The provider-specific text goes to gf_GetDataTable, together with the session's
        ' MaximumRecords setting.
        Return gf_GetDataTable(DirectCast(Session("cnGlobal"), OleDbConnection), ls_Sql, 0, 10, Session("MaximumRecords"), True)
    End Function

    'To make the search controls look a certain way
    Private Sub fp_SetControlLoc()
        ' The panel is shown through both visibility and display, and the employee grid is placed
        ' at 208px from the top.
        panelmain2.Style("visibility") = "visible"
        panelmain2.Style("display") = "block"
        gridEmpControlData.Style("top") = "208px"
    End Sub

End Class
End Namespace
