' Provides helper routines for the allocation page. They copy one project's EmployeeProjectData
' lines, with their NotificationMembers, to the project typed in txtProject, and turn a budget's
' expense and activity lines into EmployeeProjectData rows. They also fill the view dropdowns,
' zero the weekly totals kept in ViewState and shift task dates when the delay changes. Both
' allocation routines add rows to the table from Obj_ProjCtrl2.GetEmployeeProjectData and insert
' only the Added rows through an OleDbDataAdapter whose INSERT comes from an OleDbCommandBuilder
' on the session connection. fp_CheckIfDateChanged sets fs_DelayChanged and fn_DelayValue, which
' fp_AdjustStartAndEndDateForDelay reads, so the check must run before the adjustment.
Imports BQTimeLock2017Netx64.BQGlobalVariables
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits

  Inherits BasePage

#Region "Methods/Functions"
  ''*****************************************************
  ''' Function:	fp_AssignProjectAllocationData
  ''' Purpose: Used to fill the Allocation Data from Project to Employee.
  ''' Params:	None
  ''' Returns:	None
  ''' ****************************************************
  Private Function fp_AssignProjectAllocationData(ByVal strProjectID As String)
    Dim lo_AllocationCommand As OleDbDataAdapter = Nothing
    Dim lo_Row As DataRow
    Dim Str As String
    Dim obj_ProjTable As DataTable
    Dim ls_Query As String
    Dim objRows As DataRowCollection
    'Code added on 6 Nov 2017 for allocate from one project to another project .
    Dim lo_clientCommand As OleDbDataAdapter
    Dim lo_ClientCmdBuilder As OleDbCommandBuilder
    Dim obj_ClientTable As DataTable
    Dim lo_ClRow As DataRow
    Dim lo_ClRows As DataRowCollection

    Try
      ' The table is used only as a schema and buffer: each copied line is added here and then
      ' inserted through the adapter.
      obj_ProjTable = Obj_ProjCtrl2.GetEmployeeProjectData

      ' Selects the source project's lines. Single quotes in strProjectID are doubled so the id
      ' can sit inside the SQL literal. ProjectID is not read back; the target id comes from
      ' txtProject.
      Str = " SELECT EmployeeID,ID,[Description],Units,IsItemGroup,IsEmployeeGroup,IsExpense,StartDate,EndDate,PredecessorTask,PercentComplete,[Priority],[Delay] ,HasNotification,LineID"
      Str += " FROM EmployeeProjectData  "
      Str += " WHERE ProjectID ='" & Replace(strProjectID, "'", "''") & "'"

      ' "WHERE 1=2" returns no rows. It only gives the command builder the EmployeeProjectData
      ' column layout so it can generate the INSERT used by Update.
      lo_AllocationCommand = New OleDbDataAdapter("Select * FROM EmployeeProjectData WHERE 1=2",
                                                       CType(Session("CnGlobal"),
                                                       OleDbConnection))
      Dim cb As OleDbCommandBuilder = New OleDbCommandBuilder(lo_AllocationCommand)

      'Set the insert command
      lo_AllocationCommand.InsertCommand = cb.GetInsertCommand()
      'added to fix the record already present issue. 
      cb.ConflictOption = ConflictOption.OverwriteChanges

      ' This drops only the local reference; the InsertCommand already assigned to the adapter is
      ' kept.
      cb = Nothing
      objRows = gf_GetDataRows(Str)

      ' Nothing is copied when the query yields no row collection or when the target project box
      ' is blank.
      If objRows IsNot Nothing AndAlso txtProject.Text.Trim <> "" Then
        For Each thisRow As DataRow In objRows
          lo_Row = obj_ProjTable.NewRow
          ' Each copy gets a fresh LineID instead of the source line's, so the source LineID stays
          ' free to find that line's notification members.
          lo_Row.Item("LineID") = System.Guid.NewGuid()
          lo_Row.Item("EmployeeID") = thisRow.Item("EmployeeID")
          lo_Row.Item("ProjectID") = txtProject.Text.Trim
          lo_Row.Item("ID") = thisRow.Item("ID")
          lo_Row.Item("Units") = thisRow.Item("Units")
          lo_Row.Item("IsItemGroup") = thisRow.Item("IsItemGroup")
          lo_Row.Item("IsEmployeeGroup") = thisRow.Item("IsEmployeeGroup")
          lo_Row.Item("IsExpense") = thisRow.Item("IsExpense")
          lo_Row.Item("StartDate") = thisRow.Item("StartDate")
          lo_Row.Item("EndDate") = thisRow.Item("EndDate")
          lo_Row.Item("PredecessorTask") = thisRow.Item("PredecessorTask")
          lo_Row.Item("PercentComplete") = thisRow.Item("PercentComplete")
          lo_Row.Item("Priority") = thisRow.Item("Priority")
          lo_Row.Item("Description") = thisRow.Item("Description")
          lo_Row.Item("Delay") = thisRow.Item("Delay")

          ' Notifications are copied only when HasNotification is -1. For any other value, or
          ' DBNull, the new row's HasNotification is left unset and no members are copied.
          If thisRow.Item("HasNotification") IsNot DBNull.Value AndAlso thisRow.Item("HasNotification") = -1 Then
            lo_Row.Item("HasNotification") = thisRow.Item("HasNotification")

            ls_Query = "SELECT EmployeeID,IsGroup,NotificationMethod,EntryType,NotifyUpon From NotificationMembers Where LinkedRecordID= '{" & Convert.ToString(thisRow.Item("LineID")) & "}'"

            lo_ClRows = gf_GetDataRows(ls_Query)
            If lo_ClRows IsNot Nothing AndAlso lo_ClRows.Count > 0 Then
              ' The same empty "WHERE 1=2" query is used here, so Fill yields an empty table with
              ' the NotificationMembers schema and the builder can generate inserts for it.
              lo_clientCommand = New OleDbDataAdapter("SELECT * FROM NotificationMembers Where 1=2", CType(Session("CnGlobal"), OleDbConnection))
              lo_ClientCmdBuilder = New OleDbCommandBuilder(lo_clientCommand)
              obj_ClientTable = New DataTable()
              lo_clientCommand.Fill(obj_ClientTable)

              For Each clientsRow As DataRow In lo_ClRows
                lo_ClRow = obj_ClientTable.NewRow
                ' Each copied member gets a new NotificationID and a current UTC LastUpdated; its
                ' other fields are taken over unchanged.
                lo_ClRow.Item("NotificationID") = System.Guid.NewGuid()
                lo_ClRow.Item("EmployeeID") = clientsRow.Item("EmployeeID")
                lo_ClRow.Item("IsGroup") = clientsRow.Item("IsGroup")
                lo_ClRow.Item("NotificationMethod") = clientsRow.Item("NotificationMethod")
                lo_ClRow.Item("EntryType") = clientsRow.Item("EntryType")
                lo_ClRow.Item("LinkedRecordID") = "{" + Convert.ToString(lo_Row.Item("LineID")) + "}"
                lo_ClRow.Item("NotifyUpon") = clientsRow.Item("NotifyUpon")
                lo_ClRow.Item("LastUpdated") = Date.UtcNow
                obj_ClientTable.Rows.Add(lo_ClRow)
              Next

              lo_clientCommand.Update(obj_ClientTable)
            End If
          End If
          obj_ProjTable.Rows.Add(lo_Row)

          ' Update accepts the rows it saves, so rows inserted in earlier passes become Unchanged
          ' and are not sent again. On the third source line, for example, the table holds three
          ' rows but only the third is Added.
          lo_AllocationCommand.Update(obj_ProjTable.Select(Nothing, Nothing, DataViewRowState.Added))
        Next
        ' The copied dates are not altered here; the alert only warns the user to check them.
        If chk_Conflict.Checked Then
          Alert.Show("Check Conflicts is Checked. You might have few conflicting entries. Please update their Dates.", "", False, "", Me.Page.Title)
        End If
      End If
    Catch ex As Exception
      ' Each line is inserted separately, so on an exception the lines already copied stay in the
      ' database and the rest are skipped.
      gp_LogExceptionHandler(ex, False, "")
    End Try
  End Function
  ''' <summary>
  ''' Creates one EmployeeProjectData row for strProjectID from each expense and activity line of
  ''' budget lsBudgetID.
  ''' </summary>
  Private Sub fp_getBudgetedHrsToEmpProjData(ByVal strProjectID As String, ByVal lsBudgetID As String)
    Dim lsEmpIDorEGID As String
    Dim lsQuery As String = String.Empty
    Dim lo_DataRow As DataRow = Nothing
    Dim lo_RecReader As IDataReader = Nothing
    Dim empOrEG As Integer = 0
    Dim objTable As DataTable = Obj_ProjCtrl2.GetEmployeeProjectData
    'Code Added on 15Sep2017 to allocate from project to budgeted employee's
    Dim lo_AllocationCommand As OleDbDataAdapter = Nothing

    Try
      ' Expense lines supply BEUnits and IsExpense '-1'; activity lines supply BAHours and '0'.
      ' Both parts alias their columns alike so the loop reads either kind the same way, and UNION
      ' drops rows that are identical in every column.
      lsQuery = "SELECT BudgetExpense.BEUnits AS Units, BudgetExpense.EmployeeID AS EmployeeID, BudgetExpense.EGID as EGID, BudgetExpense.ExpID AS ID,BudgetExpense.BEDescription AS Description,  '-1' AS IsExpense,  BudgetExpense.EGID  as EG, BudgetExpense.XGID as GID FROM Budget INNER  JOIN BudgetExpense ON Budget.BudgetID = BudgetExpense.BudgetID where  BudgetExpense.BudgetID='" + Replace(lsBudgetID, "'", "''") + "' UNION SELECT BudgetActivity.BAHours AS Units, BudgetActivity.EmployeeID AS EmployeeID, BudgetActivity.EGID as EGID, BudgetActivity.ActivityID AS ID, BudgetActivity.BADescription AS Description,  '0' AS IsExpense, BudgetActivity.EGID as EG, BudgetActivity.AGID as GID  FROM Budget INNER JOIN BudgetActivity ON Budget.BudgetID =  BudgetActivity.BudgetID where BudgetActivity.BudgetID='" + Replace(lsBudgetID, "'", "''") + "';"

      lo_AllocationCommand = New OleDbDataAdapter("Select * FROM EmployeeProjectData WHERE 1=2",
                                                    CType(Session("CnGlobal"),
                                                    OleDbConnection))
      ' As in the copy routine, the empty "WHERE 1=2" adapter exists only so the builder can
      ' supply the INSERT.
      Dim cb As OleDbCommandBuilder = New OleDbCommandBuilder(lo_AllocationCommand)
      'Set the insert command
      lo_AllocationCommand.InsertCommand = cb.GetInsertCommand()
      'added to fix the record already present issue. 
      cb.ConflictOption = ConflictOption.OverwriteChanges

      cb = Nothing

      lo_RecReader = gf_ExecuteReader(lsQuery, CType(Session("cnGlobal"), OleDbConnection))

      While lo_RecReader.Read()
        ' A blank EmployeeID means the line is budgeted to an employee group. For example,
        ' EmployeeID "" with EGID "G1" stores "G1" in the EmployeeID column with IsEmployeeGroup
        ' -1.
        If (lo_RecReader.Item("EmployeeID").ToString().Trim() <> String.Empty) Then
          empOrEG = 0
          lsEmpIDorEGID = "EmployeeID"
        Else
          empOrEG = -1
          lsEmpIDorEGID = "EGID"
        End If

        lo_DataRow = objTable.NewRow()
        lo_DataRow.Item("LineID") = Guid.NewGuid()

        lo_DataRow.Item("EmployeeID") = lo_RecReader.Item(lsEmpIDorEGID)
        lo_DataRow.Item("IsEmployeeGroup") = empOrEG
        lo_DataRow.Item("ProjectID") = strProjectID

        ' Appending "" turns DBNull into "", so a line with no item ID is treated as an item
        ' group: its GID is stored as ID and IsItemGroup is set to -1.
        If (lo_RecReader.Item("ID") & "" = "") Then
          lo_DataRow.Item("ID") = lo_RecReader.Item("GID")
          lo_DataRow.Item("IsItemGroup") = -1
        Else
          lo_DataRow.Item("ID") = lo_RecReader.Item("ID")
          lo_DataRow.Item("IsItemGroup") = 0
        End If

        lo_DataRow.Item("Units") = lo_RecReader.Item("Units")
        lo_DataRow.Item("IsExpense") = lo_RecReader.Item("IsExpense")
        lo_DataRow.Item("Description") = lo_RecReader.Item("Description")
        objTable.Rows.Add(lo_DataRow)

        ' Rows are inserted one at a time as they are read, the same way as in
        ' fp_AssignProjectAllocationData.
        lo_AllocationCommand.Update(objTable.Select(Nothing, Nothing, DataViewRowState.Added))
      End While

      lo_RecReader.Close()
    Catch ex As Exception
      gp_LogExceptionHandler(ex, False, "")
    Finally
      If lo_RecReader IsNot Nothing AndAlso Not lo_RecReader.IsClosed Then
        lo_RecReader.Close()
      End If
    End Try
  End Sub
  ''*****************************************************
  ''' Function:	fp_AddDropdownItems
  ''' Purpose: Adds the hours to the view by dropdown and other view modes (Week view, distributive view etc)
  ''' Params:	None
  ''' Returns:	None
  ''' 
  Private Sub fp_AddDropdownItems()
    Try
      ddViewBy.Items.Add(Session("gs_Project_CusLabels_0"))
      ddViewBy.Items.Add(Session("gs_Employee_CusLabels_0"))
      ddViewBy.SelectedValue = Session("gs_Project_CusLabels_0").ToString
      ddViewByCalView.Items.Add(Session("gs_Project_CusLabels_0") & ", Hours")
      ddViewByCalView.Items.Add(Session("gs_Project_CusLabels_0") & ", Amounts")
      ddViewByCalView.Items.Add(Session("gs_Employee_CusLabels_0") & ", Hours")
      ddViewByCalView.Items.Add(Session("gs_Employee_CusLabels_0") & ", Amounts")
      ddViewByCalView.SelectedValue = Session("gs_Project_CusLabels_0") & ", Hours"
      ddMode.Items.Add("Distributive View")
      ' "Smart View" is offered only when the session data provider is SQL.
      If (Session("gs_DataProvider").ToUpper = "SQL") Then
        ddMode.Items.Add("Smart View")
      End If
      ddMode.Items.Add("Start Week View")
      ' The last item is always "Start Week View", whether or not "Smart View" was added for the
      ' SQL provider.
      ddMode.SelectedIndex = ddMode.Items.Count - 1
    Catch ex As Exception
      gp_LogExceptionHandler(ex, False, "")
    End Try
  End Sub

  ''*****************************************************
  ''' <summary>  Function:	fp_ResetViewstates
  '''   Purpose: Resets view states to Zeros
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub fp_ResetViewstates()
    ' Clears the actual, scheduled and ten weekly totals kept in ViewState.
    Me.ViewState("Actualhours") = 0
    Me.ViewState("Scheduledhours") = 0
    Me.ViewState("Week1") = 0
    Me.ViewState("Week2") = 0
    Me.ViewState("Week3") = 0
    Me.ViewState("Week4") = 0
    Me.ViewState("Week5") = 0
    Me.ViewState("Week6") = 0
    Me.ViewState("Week7") = 0
    Me.ViewState("Week8") = 0
    Me.ViewState("Week9") = 0
    Me.ViewState("Week10") = 0
  End Sub

  ''' <summary>checks if the end date or delay or percent complete is changed.</summary>
  ''' <remarks></remarks>
  Private Sub fp_CheckIfDateChanged()
    ' This is a plain text comparison with the hidden field, so any textual difference in the end
    ' date counts as a change.
    If txtEndDate.Text <> hdnEndDate.Value Then
      fb_EndDateChanged = True
    End If

    ' Only the difference in delay is stored. With hidden "2" and textbox "5", fn_DelayValue is 3
    ' and fs_DelayChanged is True. With hidden "" and textbox "0" the texts differ, but both parse
    ' to 0, so the flag is False.
    If hdnDelay.Value <> txtDelay.Text.Trim Then
      Dim oldDelayValue As Integer
      Dim newDelayValue As Integer

      If hdnDelay.Value.Trim = "" Then
        oldDelayValue = 0
      Else
        oldDelayValue = CType(hdnDelay.Value, Integer)
      End If

      If txtDelay.Text.Trim = "" Then
        newDelayValue = 0
      Else
        newDelayValue = CType(txtDelay.Text.Trim, Integer)
      End If

      fn_DelayValue = newDelayValue - oldDelayValue
      If fn_DelayValue = 0 Then
        fs_DelayChanged = False
      Else
        fs_DelayChanged = True
      End If
    End If

    ' fb_TaskCompleted is set only when the percentage changed and reaches 100 or more; it is
    ' never reset to False here.
    If hdnPercentComplete.Value <> txtPercentComplete.Text.Trim Then
      If txtPercentComplete.Text.Trim <> "" AndAlso CType(txtPercentComplete.Text.Trim, Double) >= 100 Then
        fb_TaskCompleted = True
      End If
    End If
  End Sub

  ''' <summary>get task end date.</summary>
  ''' <param name="ls_TaskID"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function ff_getTaskEndDate(ByVal ls_TaskID As String) As String
    Dim ls_query As String

    ' LineID is a GUID, and its literal depends on the provider: a quoted string for SQL, or the
    ' "{guid {...}}" form otherwise.
    ls_query = "SELECT  EndDate FROM EmployeeProjectData WHERE LineID="

    If CType(Session("gs_DataProvider").ToString.ToUpper, String) = "SQL" Then
      ls_query += "'" & Replace(ls_TaskID, "'", "''") & "';"
    Else
      'for MSAccess
      ls_query += "{guid {" & Replace(ls_TaskID, "'", "''") & "}};"
    End If

    Return gf_ExecuteQueryScalar(ls_query, CType(Session("cnGlobal"), OleDbConnection))
  End Function

  ''' <summary>this function adjust the start and end date for delay. delay is used to postpond the task fro given no of days.</summary>
  ''' <param name="Obj_ProjCtrl2"></param>
  ''' <param name="ls_StartDate"></param>
  ''' <param name="ls_EndDate"></param>
  ''' <remarks></remarks>
  Private Sub fp_AdjustStartAndEndDateForDelay(ByRef Obj_ProjCtrl2 As WebSuite.BQWS_EmployeeProjectData.EmployeeProjectData, ByRef ls_StartDate As String, ByRef ls_EndDate As String)
    Dim ls_currEndDate As String
    Dim ls_currStartDate As String
    Dim ln_delayBy As Integer
    Dim ln_taskDuration As Integer
    Dim ls_predTaskEndDate As String

    ' Dates move only when fp_CheckIfDateChanged found a nonzero change in delay.
    If fs_DelayChanged Then
      If fn_DelayValue <> 0 Then
        'if predessor task change
        If ddPredecessorTask.SelectedValue <> "" Then
          ' then get end date of that task and postpond 
          ls_predTaskEndDate = ff_getTaskEndDate(ddPredecessorTask.SelectedValue)
          If txtDelay.Text.ToString = "" Then
            ln_delayBy = 0
          Else
            ln_delayBy = CType(txtDelay.Text, Integer)
          End If
        Else
          If txtStartDate.Text <> "" Then
            ls_predTaskEndDate = ""
          End If
        End If

        ' The duration in ViewState is added to the delay for the end date; a non-numeric value
        ' counts as 0 days.
        If IsNumeric(ViewState("Duration")) Then
          ln_taskDuration = Me.ViewState("Duration")
        Else
          ln_taskDuration = 0
        End If

        If ls_predTaskEndDate <> "" Then
          ' Start dates that fall on a weekend move to Monday. A predecessor ending Friday with
          ' delay 1 gives Saturday, plus 2 days is Monday; with delay 2 it gives Sunday, plus 1
          ' day is Monday.
          ls_currStartDate = DateAdd(DateInterval.Day, ln_delayBy, CType(ls_predTaskEndDate, Date))
          If CType(ls_currStartDate, Date).DayOfWeek = DayOfWeek.Saturday Then
            ls_currStartDate = DateAdd(DateInterval.Day, 2, CType(ls_currStartDate, Date))
          End If

          If CType(ls_currStartDate, Date).DayOfWeek = DayOfWeek.Sunday Then
            ls_currStartDate = DateAdd(DateInterval.Day, 1, CType(ls_currStartDate, Date))
          End If

          ' The end date is computed from the predecessor's end, not from the shifted start. For
          ' example, predecessor end Wednesday, delay 1 and duration 3 give Sunday, which moves to
          ' Monday.
          ls_currEndDate = DateAdd(DateInterval.Day, ln_delayBy + ln_taskDuration, CType(ls_predTaskEndDate, Date))

          If CType(ls_currEndDate, Date).DayOfWeek = DayOfWeek.Saturday Then
            ls_currEndDate = DateAdd(DateInterval.Day, 2, CType(ls_currEndDate, Date))
          End If

          If CType(ls_currEndDate, Date).DayOfWeek = DayOfWeek.Sunday Then
            ls_currEndDate = DateAdd(DateInterval.Day, 1, CType(ls_currEndDate, Date))
          End If

          If ls_currStartDate <> "" Then
            txtStartDate.Text = ls_currStartDate
            ls_StartDate = ls_currStartDate
            Obj_ProjCtrl2.StartDate = ls_StartDate
          Else
            txtStartDate.Text = ""
          End If

          If ls_currEndDate <> "" Then
            txtEndDate.Text = ls_currEndDate
            ls_EndDate = ls_currEndDate
            Obj_ProjCtrl2.EndDate = ls_EndDate
          Else
            txtEndDate.Text = ""
          End If

          ' Marks the end date as changed so later code treats it like an edit made by the user.
          fb_EndDateChanged = True
        End If
      End If

      ' Cleared so that a second call does not shift the dates again for the same edit.
      fs_DelayChanged = False
    End If
  End Sub

  Private Sub fp_ImplementCustomLabels()
    lblEmployeeID.Text = Session("gs_Employee_CusLabels_0") & " ID:"
    lblProjectID.Text = Session("gs_Project_CusLabels_0") & " ID:"
    chk_Vendor.Text = "Show " & Session("VNDRCustonLabel")

    'Used DataGrid for EditTemplateColumn features.
    With gridEmpControlData
      ' Headers are set by column position, so columns 2 to 7 of the grid must stay in this order
      ' or the wrong headers appear.
      .Columns(2).HeaderText = Session("gs_Employee_CusLabels_0") & " ID"
      .Columns(3).HeaderText = Session("gs_Project_CusLabels_0") & " ID"
      .Columns(4).HeaderText = "ID"
      .Columns(5).HeaderText = "Description"
      .Columns(6).HeaderText = "Units"
      .Columns(7).HeaderText = " " & Session("EC_CustomLabel")
    End With
  End Sub
  ''*****************************************************
  ''' Function : 	fp_ControlAttributes 
  '''     Pupose : 	Used to Add Additional Attribure To Control Like Client Side Events.
  ''' Params : 	None
  ''' Returns:   	None
  ''' 
  Private Sub fp_ControlAttributes()
    lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Allocate.htm','false')")    'Addition Of Attributes To Save Link Button
    ' The postback goes ahead only when the client-side formValidation returns true; a false
    ' return cancels the click.
    lnkSave.Attributes.Add("onclick", "javascript:return formValidation();")
  End Sub
#End Region  'Methods/Functions


End Class
End Namespace
