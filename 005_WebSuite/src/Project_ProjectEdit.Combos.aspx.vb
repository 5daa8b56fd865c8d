Imports System.Drawing
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports Microsoft.Exchange.WebServices.Data
Imports System.Web.Mail
Imports System.IO


Partial Public Class Project_ProjectEdit
    Inherits BasePage

    Private Sub fp_PopulateAjaxTable(Optional ByVal FloodClientOnly As Boolean = False)
        Dim dt As DataTable
        Dim lsSQL As String
        ' Set DataAccess Mode      
        Try
            ' ** December 01, 2009
            ' ** We want our Combo Display to be the BQ DROP DOWN viewer when the Data Provider is SQL...
            ' ** When the Data Provider is ACCESS we want our custom Combo Display the Client ID - Client Name
            ' ** All of these combos use the gf_GetAjaxID function in the 3 cs files.  The file/lines  which 
            ' ** determine the filters for the display of each ComboBox also need to be changed to "ID" instead of "myText"
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' The SQL branch uses + with coalesce, while the other branch uses &. Both build
                ' the same " |. "-separated ID column, so a change to the format must be made in
                ' both branches.
                lsSQL = "SELECT Client.ClientID, Client.ClientID + ' |. ' + coalesce(ClientLName,'') + ' |. ' + coalesce(ClientFName,'') + ' |. ' +  coalesce(ClientCompany,'') + ' |. ' + coalesce(EmployeeID,'') as ID FROM Client "
            Else
                lsSQL = "SELECT Client.ClientID, Client.ClientID & "" |. ""  & ClientLName & "" |. ""   & ClientFName & "" |. ""  & ClientCompany & "" |. ""  & EmployeeID  as ID  FROM Client "
            End If

            ' Added Subquery for EmployeeControl INNER JOIN to Restrict to those Clients matching the 
            ' assigned ClientID in EmployeeControl for the LoggedOn Employee, 
            ' if the Security for EmployeeControl is ON (Session("gb_SecurityOn")= True) and 
            ' if the LoggedOn ID is not the "SUPERVISOR"
            If Session("giProject_SkipEmployeeControl") = False _
                    And Session("gb_SecurityOn") = True And UCase(Session("gs_UserID") & "") <> "SUPERVISOR" Then
                ' This limits clients to those with at least one project assigned to the user
                ' through EmployeeControl rows of ControlType 1. DISTINCT keeps a client with
                ' several such projects from appearing more than once.
                lsSQL = lsSQL & "INNER JOIN (SELECT DISTINCT Project.CLIENTID FROM Project " _
                                & "INNER JOIN " _
                                & "(SELECT ControlID FROM EmployeeControl WHERE ControlType =1 AND "
                ' Single quotes are doubled so the user ID stays inside the SQL literal.
                lsSQL = lsSQL & "EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC2 "
                lsSQL = lsSQL & "ON Project.ProjectID = EC2.ControlID) EC " _
                               & "ON Client.ClientID = EC.ClientID "
            End If
            ' This WHERE must follow the optional join. The filter clauses below start with AND
            ' and depend on it.
            lsSQL &= " WHERE (Status = 'Active'  OR Status Is Null) "

            ' Added the following to not display selected clients if filters are on.
            Dim ls_Filters As String = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "CLIENT_FILTERS", "", True, UCase(Session("gs_UserID")))
            If chkFilters.Checked = True Then
                If ls_Filters <> "" Then
                    ' ls_Filters goes into IN(...) exactly as stored, so it must already be a
                    ' comma-separated list of quoted IDs. An empty setting adds no filter and
                    ' every active client is listed.
                    lsSQL &= "AND Client.ClientID IN(" & ls_Filters & ") "
                End If
            Else

            End If


            lsSQL &= " ORDER BY Client.ClientID;"
            ' Added to populate ClientData table as long as the AJAX FillBack has not re-executed through the cmbEmployee_SelectedIndexChanged event
            dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), lsSQL, 0, 10, Session("MaximumRecords"), True)
            ' A blank first row (ClientID = "") lets the list start with no client chosen.
            Dim myDR As DataRow = dt.NewRow
            myDR(0) = ""
            dt.Rows.InsertAt(myDR, 0)
            CType(Session("ClientData"), DataTable).Clear()
            Session("ClientData") = dt
        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try

        ' Passing True refreshes only the client list. The manager and project lists in session
        ' stay as they were.
        If Not FloodClientOnly Then
            Try


                ' December 01, 2009
                ' ** We want our Combo Display to be the BQ DROP DOWN viewer when the Data Provider is SQL...
                ' ** When the Data Provider is ACCESS we want our custom Combo Display the EmployeeID - EmployeeName
                ' ** All of these combos use the gf_GetAjaxID function in the 3 cs files.  The file/lines  which 
                ' ** determine the filters for the display of each ComboBox also need to be changed to "ID" instead of "myText"

                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    lsSQL = "SELECT EmployeeID + ' |. ' + coalesce(EmpLName,'') + ' |. '  + coalesce(EmpFName,'') + ' |. ' + coalesce(EmpMI,'') + ' |. ' +  coalesce(EmpTitle,'') as ID"
                Else
                    lsSQL = "SELECT EmployeeID & "" |. "" & EmpLName & "" |. ""  & EmpFName & "" |. "" & EmpMI & "" |. "" &  EmpTitle as ID"
                End If

                ' Setup the From and WHERE portions of the Employee Combo SQL String
                ' ProjectManagers/GroupManagers are from list of Employees
                lsSQL &= " FROM Employee WHERE (  (Status IS NULL OR Status='Active')) "


                Dim ls_Filters As String = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMP_FILTERS", "", True, UCase(Session("gs_UserID")))

                ' Only one trailing comma is removed, which keeps IN(...) from ending in a comma.
                If ls_Filters.EndsWith(",") Then
                    ls_Filters = ls_Filters.Substring(0, ls_Filters.Length - 1)
                End If
                ' Added the following to not display selected employees if filters are on.
                If chkFilters.Checked = True Then
                    If ls_Filters <> "" Then
                        lsSQL = lsSQL & "AND EmployeeID IN(" & ls_Filters & ") "
                    End If
                Else

                End If
                lsSQL &= " ORDER BY EmployeeID;"

                ' Added to populate ManagerData table as long as the AJAX FillBack has not re-executed through the cmbEmployee_SelectedIndexChanged event
                dt = gf_GetDataTable(CType(Session("CnGlobal"), OleDbConnection), lsSQL, 1, 100, Session("MaximumRecords"), True)
                Session("ManagerData") = dt
                dt.Dispose()

            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            End Try

            Try
                ' December 01, 2009
                ' ** We want our Combo Display to be the BQ DROP DOWN viewer when the Data Provider is SQL...
                ' ** When the Data Provider is ACCESS we want our custom Combo Display the ProjectID - ProjectName 
                ' ** All of these combos use the gf_GetAjaxID function in the 3 cs files.  The file/lines  which 
                ' ** determine the filters for the display of each ComboBox also need to be changed to "ID" instead of "myText"
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    lsSQL = "SELECT ProjectID  AS ID FROM Project "
                Else
                    lsSQL = "SELECT ProjectID  AS ID   FROM Project "
                End If
                ' Unlike the client list, this join does not check gb_SecurityOn or SUPERVISOR. It
                ' applies whenever giProject_SkipEmployeeControl is False.
                If Session("giProject_SkipEmployeeControl") = False Then

                    lsSQL = lsSQL & " INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC "
                    lsSQL = lsSQL & " ON Project.ProjectID = EC.ControlID "
                End If

                lsSQL = lsSQL & " WHERE ( ProjectStatus <> 'Inactive')"

                ' This further limits projects to those whose EmployeeID is the user, unless the
                ' user may read all projects or is SUPERVISOR.
                If Session("AllowReadUpdateDeleteAll_Proj") = False And UCase(Session("gs_UserID")) <> "SUPERVISOR" Then
                    lsSQL = lsSQL & " AND EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "'"
                End If
                lsSQL &= "  ORDER BY ProjectID;"
                dt = gf_GetDataTable(CType(Session("CnGlobal"), OleDbConnection), lsSQL, 1, 100, Session("MaximumRecords"), True)
                Session("ProjPhaseData") = dt
                dt.Dispose()

            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            End Try
        End If

    End Sub
    Private Sub fp_PopulateCombos()
        Dim ldt As DataTable
        Dim myDR As DataRow
        
        Dim ls_Where As String = ""

        '----Get the Feeschedules
        Try
            ' December 01, 2009
            ' ** We want our Combo Display to be the BQ DROP DOWN viewer when the Data Provider is SQL...
            ' ** When the Data Provider is ACCESS we want our custom Combo Display the FSID - FSName 
            ' ** All of these combos use the gf_GetAjaxID function in the 3 cs files.  The file/lines  which 
            ' ** determine the filters for the display of each ComboBox also need to be changed to "ID" instead of "myText"
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ls_Where = "SELECT FSID, FSID + ' |. ' + coalesce(FSName,'')  as myText "
            Else
                ls_Where = "SELECT FSID, FSID & "" |. ""  & FSName   as myText "
            End If
            ls_Where = ls_Where & " FROM FeeSchedule WHERE (status IS NULL OR status = 'Active') ORDER BY FSID;"
            ldt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), ls_Where, 0, 10, Session("MaximumRecords"), True)
            myDR = ldt.NewRow
            myDR(0) = ""
            ldt.Rows.InsertAt(myDR, 0)
            Me.cmbFS2.DataSource = ldt
            Me.cmbFS2.DataBind()

        Catch ex As Exception
            gp_LogExceptionHandler(ex) 'changed from return to log  12/18/2013
        End Try

        Try
            ' dt is the class field, shared with fp_FillClientContactDropdown, not the local ldt
            ' used above.
            dt = Nothing
            ' This reuses the fee schedule query still held in ls_Where, so cmbDFS2 shows the same
            ' list as cmbFS2. It must run before ls_Where is reset for the expense schedules.
            dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), ls_Where, 0, 10, Session("MaximumRecords"), True)
            myDR = dt.NewRow
            myDR(0) = ""
            dt.Rows.InsertAt(myDR, 0)
            Me.cmbDFS2.DataSource = dt
            Me.cmbDFS2.DataBind()
        Catch ex As Exception
            gp_LogExceptionHandler(ex) 'changed from return to log  12/18/2013
        End Try

        '----Get the ExpFeeschedules
        Try
            ls_Where = String.Empty

            ' December 01, 2009
            ' ** We want our Combo Display to be the BQ DROP DOWN viewer when the Data Provider is SQL...
            ' ** When the Data Provider is ACCESS we want our custom Combo Display the FSID - FSName 
            ' ** All of these combos use the gf_GetAjaxID function in the 3 cs files.  The file/lines  which 
            ' ** determine the filters for the display of each ComboBox also need to be changed to "ID" instead of "myText"
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ls_Where = "SELECT FSExpID, FSExpID + ' |. ' + coalesce(FSName,'')  as myText "
            Else
                ls_Where = "SELECT FSExpID, FSExpID & "" |. ""  & FSName   as myText "
            End If
            ls_Where = ls_Where & " FROM FeeScheduleExp WHERE (status IS NULL OR status = 'Active') ORDER BY FSExpID;"
            dt = Nothing
            dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), ls_Where, 0, 10, Session("MaximumRecords"), True)
            myDR = dt.NewRow
            myDR(0) = ""
            dt.Rows.InsertAt(myDR, 0)
            Me.cmbFSExp2.DataSource = dt
            Me.cmbFSExp2.DataBind()
        Catch ex As Exception
            gp_LogExceptionHandler(ex) 'changed from return to log  12/18/2013
        End Try

        '----Get the Budgets
        Try
            ls_Where = String.Empty

            ' December 01, 2009
            ' ** We want our Combo Display to be the BQ DROP DOWN viewer when the Data Provider is SQL...
            ' ** When the Data Provider is ACCESS we want our custom Combo Display the FSID - FSName 
            ' ** All of these combos use the gf_GetAjaxID function in the 3 cs files.  The file/lines  which 
            ' ** determine the filters for the display of each ComboBox also need to be changed to "ID" instead of "myText"
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ls_Where = "SELECT BudgetID, BudgetID + ' |. ' + coalesce(BudgetGroupDesc,'')  as myText "
            Else
                ls_Where = "SELECT BudgetID, BudgetID & "" |. ""  & BudgetGroupDesc   as myText "
            End If
            ' IsEstimate = 0 selects plain budgets. The estimate list below reads the same Budget
            ' table with IsEstimate = -1.
            ls_Where = ls_Where & " FROM Budget WHERE IsEstimate = 0 AND (status IS NULL OR status = 'Active') ORDER BY BudgetID;"
            dt = Nothing
            dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), ls_Where, 0, 10, Session("MaximumRecords"), True)
            myDR = dt.NewRow
            myDR(0) = ""
            dt.Rows.InsertAt(myDR, 0)
            Me.cmbBudget.DataSource = dt
            Me.cmbBudget.DataBind()
        Catch ex As Exception
            gp_LogExceptionHandler(ex) 'changed from return to log  12/18/2013
        End Try

        '----Get the Estimate
        Try
            ls_Where = String.Empty

            ' December 01, 2009
            ' ** We want our Combo Display to be the BQ DROP DOWN viewer when the Data Provider is SQL...
            ' ** When the Data Provider is ACCESS we want our custom Combo Display the FSID - FSName 
            ' ** All of these combos use the gf_GetAjaxID function in the 3 cs files.  The file/lines  which 
            ' ** determine the filters for the display of each ComboBox also need to be changed to "ID" instead of "myText"
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ls_Where = "SELECT BudgetID, BudgetID + ' |. ' + coalesce(BudgetGroupDesc,'')  as myText "
            Else
                ls_Where = "SELECT BudgetID, BudgetID & "" |. ""  & BudgetGroupDesc   as myText "
            End If
            ls_Where = ls_Where & " FROM Budget WHERE IsEstimate = -1 AND (status IS NULL OR status = 'Active') ORDER BY BudgetID;"
            dt = Nothing
            dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), ls_Where, 0, 10, Session("MaximumRecords"), True)
            myDR = dt.NewRow
            myDR(0) = ""
            dt.Rows.InsertAt(myDR, 0)
            Me.ddlEstimate.DataSource = dt
            Me.ddlEstimate.DataBind()
        Catch ex As Exception
            gp_LogExceptionHandler(ex) 'changed from return to log  12/18/2013
        End Try

    End Sub
    Private Sub fp_FillClientContactDropdown()


        Dim myDR As DataRow
        Try
            ' The contact list follows hdnOldClient, so that field must hold the current client
            ' before this runs. An empty value gives a list with only the blank row.
            lsSql = "SELECT CliConID FROM ClientContact WHERE ClientID = '" & Replace(hdnOldClient.Value, "'", "''") & "' ORDER BY CliConID;"
            dt = Nothing
            dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), lsSql, 0, 10, Session("MaximumRecords"), True)
            myDR = dt.NewRow
            myDR(0) = ""
            dt.Rows.InsertAt(myDR, 0)
            Me.cmbContact2.DataSource = dt
            Me.cmbContact2.DataBind()

        Catch ex As Exception
            gp_LogExceptionHandler(ex) 'changed from return to log  12/18/2013
        End Try

    End Sub
    Private Sub fp_GetClientSecurity(ByVal UID As String)
        ' Set User Field Security 
        Dim ls_SecurityString As String
        Dim li_Col As Short
        Dim li_Index As Short
        Dim lab_Immutable(16) As Byte  ' create a variable lab_Immutable 1 Dim Byte Array

        Try
            Session("AllowAddNew_ClientProjScreen") = True

            For li_Index = 0 To lab_Immutable.Length - 1
                ' The string "1" converts to the Byte value 1, so every field starts as allowed
                ' before the security string is applied.
                lab_Immutable(li_Index) = "1"
            Next
            ' Check for Field Security
            If Session("gb_SecurityOn") = True And Session("gs_UserID").ToString.ToUpper <> "SUPERVISOR" Then
                ls_SecurityString = gf_GetSecuritySettings(6, UID, CType(Session("cnGlobal"), OleDbConnection), True) ' Client Project Security 

                ' Fill the Remaining Array with 1
                ls_SecurityString = ls_SecurityString.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

                ' Remove the 1st Pipe
                If Left(ls_SecurityString, 1) = "|" Then
                    ' This drops both the leading and the trailing character. Worked example:
                    ' "|0|1|1|" (7 characters) becomes "0|1|1" (5 characters).
                    ls_SecurityString = Mid(ls_SecurityString, 2, ls_SecurityString.Length - 2)
                End If

                ' Flags are one character each with a pipe between them, so stepping by 2 reads
                ' positions 0, 2, 4 and so on. li_Col counts flags, so the fourth flag lands in
                ' lab_Immutable(3).
                For li_Index = 0 To Len(Trim(ls_SecurityString)) - 1 Step 2

                    Try
                        ' Turn On all Fields in case we do not find a Em column
                        lab_Immutable(li_Col) = "1"
                    Catch
                    End Try

                    ' Now Change the Em column so we can read only in the Webform 
                    Try
                        ' Only 17 slots exist (0 to 16). Any flag past the seventeenth raises an
                        ' index error, which the empty Catch swallows.
                        lab_Immutable(li_Col) = ls_SecurityString.Substring(li_Index, 1)
                    Catch
                    End Try

                    li_Col = li_Col + 1
                Next

                ' Slot 3 is the only flag read here. A "0" at that position turns off adding new
                ' records from this screen.
                If lab_Immutable(3) = 0 Then Session("AllowAddNew_ClientProjScreen") = False

            End If
        Catch ex As Exception
            ' Exit the Subroutine
            Return
        End Try
    End Sub

    Protected Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        ' The update path runs only for an existing ProjectID (not missing and not the literal '')
        ' while in Edit mode. Everything else is saved as a new record through fp_SaveRecord.
        If Not Request.Params("ProjectID") = Nothing And Request.Params("ProjectID") <> "''" And Session("ProjectMode") = "Edit" Then
            If hdnParentOnly.Value = "True" Then
                Session("ProjectID") = lblID.Text
                ' ** flag to indicate is the record was updated in the subprocedures else update the record
                If Not fs_isUpdate Then
                    ' fs_isUpdate is checked so that a record already updated in the subprocedures
                    ' is not written a second time.
                    fp_Update()
                End If

                lblID.BackColor = Color.LightGray
                lnkSave.Enabled = Session("AllowUpdate_Proj")
            End If
            ' Both hidden flags must be something other than "False" before the phase status and
            ' contract amount changes are saved.
            If hdnPrjPhasesStatusChange.Value <> "False" Then
                If hdnContractAmountPhaseChanged.Value <> "False" Then
                    Session("ProjectID") = lblID.Text
                    ' ** flag to indicate is the record was updated in the subprocedures else update the record
                    If Not fs_isUpdate Then
                        fp_Update()
                    End If

                    lblID.BackColor = Color.LightGray
                    lnkSave.Enabled = Session("AllowUpdate_Proj")
                End If
            End If

        Else
            Session("ProjectID") = lblID.Text
            fp_SaveRecord()
            If lblID.Text <> "" Then
                ' The ID is locked once the first save has given it a value.
                lblID.ReadOnly = "True"
            End If
            lnkNew.Enabled = Session("AllowAddNew_Proj")
        End If

        ' The buffer state is reset after every save, whichever path ran.
        txtBufferState.Value = "0"

        ' Level, phases, groups and control data are reloaded only when the request names a
        ' project.
        If Not Request.Params("ProjectID") = Nothing Then

            'Level
            fs_projectLevel = gf_GetLevelOfProject(Request.Params("ProjectID").ToString.Trim)
            fb_HasProjectPhases = fp_HasPhases()

            ' The Boolean is stored as the text "True" or "False".
            hdnIsPhasedProject.Value = fb_HasProjectPhases

            gp_GetLstGroup(Request.Params("ProjectID").ToString.Trim, "Project", lstGroups)
            fp_ProcessControlData(True, True, Request.Params("ProjectID").ToString.Trim, True)
        End If


    End Sub

End Class 'Project_ProjectEdit
