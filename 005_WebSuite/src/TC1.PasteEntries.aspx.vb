' Copies the time entries selected in the grid gridTE into new rows of fdt_PasteTC, saves them
' with fda_CopyPaste.Update, then reports any skipped entries and refreshes the grid. The
' paste-special settings come from one Session string. They can replace the date, project,
' employee and rates, shift the date, or fan each selected entry out to every member of an
' employee group. fp_FillDatasetWithToBeCopiedRows must fill fdt_PasteTC before any copy is made,
' because each new row is cloned from the fdt_PasteTC row whose TEID matches the grid row. Two
' loops apply the same filters: permission, negative and zero hours, prevent-TE rule, closing
' date, project start date, stop limit, control hours, memo and system-time. A shared counter
' stops both loops after 30 copies. The Finally block clears the paste-special Session value and
' fdt_PasteTC, so each paste starts from a fresh fill.
#Region " Imports "

Imports WebSuite.BQENUMS
Imports WebSuite.BQWS_TimeEntry
Imports System.Web.UI.WebControls
Imports System.Data.OleDb

#End Region

Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Runs the whole paste in one call. The group path runs when paste special names an employee
    ''' group and fbCopyAsIs is False. Otherwise the grid path runs, but only when fbCopyAsIs is set
    ''' or paste-special details exist. The parameter frm is not read.
    ''' </summary>
    Private Sub fp_PasteTEntries(ByVal frm As Object)
        Dim ls_ProjectMark As String = ""
        Dim ll_Count As Integer
        Dim lb_ZeroHoursOkay As Boolean
        Dim lb_PrevClosingDate As Boolean
        Dim lb_PrevProjectStartDate As Boolean
        Dim ls_PastequeryEG_ID As String = ""
        Dim lb_pastespecialDateOK As Boolean = False
        Dim lb_pastespecialEmployeeOK As Boolean = False
        Dim lb_pastespecialProjOK As Boolean = False
        Dim lb_pastespecialEmpGroupOK As Boolean = False
        Dim lb_pastespecialSkipSameEmpOK As Boolean
        Dim lb_pastespecialAddDaysOK As Boolean = False
        Dim lb_pastespecialSubtractDaysOK As Boolean = False
        Dim ldt_Closingdate As DateTime
        Dim ls_PasteSpecialValue As String = ""
        Dim ls_NEW_TE_Date As String = ""
        Dim ls_NEW_employeeID As String = ""
        Dim ls_NEW_projectid As String = ""
        Dim ls_AddDays As String = ""
        Dim ls_SubtractDays As String = ""
        Dim ls_pastequery_ClassID As String = ""
        Dim ls_Pastequery_projectName As String = ""
        Dim ls_NEW_billrate As String = ""
        Dim ls_NEW_costrate As String = ""
        ' The replacement bill and cost rates, parsed once from the paste-special fields and
        ' written into each copied row in the grid path.
        Dim lsingle_billrate, lsingle_costrate As Single
        Dim lb_paste_empproj_value As Boolean = False
        Dim lb_PastedFromEmpGroup As Boolean = False
        Dim ls_dates As String() = Nothing
        ' Auto-approve flags for the project and the employee, held as Short, so a converted True
        ' is stored as -1 and still equals True in the tests below.
        Dim ln_AAProj, ln_AAEmp As Short
        Dim ls_PasteArray() As String
        Dim lb_PasteFromReporting As Boolean = False
        Dim lrow_PasteTCRows() As DataRow
        Dim lrow_Pasterow As DataRow
        ' Set from the approval permission for each row. Auto-approval needs this flag together
        ' with a project or employee auto-approve flag.
        Dim lb_AllowPasteWhenMissingPermission As Boolean = True
        Dim ls_AllowedPaste As String = ""
        ' Collects the new TEIDs, comma-separated, in the grid path before they are copied to
        ' ViewState.
        Dim ls_GuidIDs As String = ""
        Dim ls_CheckStatus As String = ""
        Dim ln_ItemCount As Short
        ' Counts the rows added across both paths. When it reaches 30, the next qualifying row
        ' pushes it to 31 and ends the paste.
        Dim ln_PasteCount As Short
        Dim ls_SaveProjRs As String
        Dim ls_ProjTyep As String
        Dim ls_PasteQuery As String
        Dim ls_IsSub As String
        ' ln_ControlHours, ln_ControlSoFar and lb_WithinControlHours are filled by
        ' gp_ControlHoursUnits. ln_ControlCheckHours holds the copy's aHours.
        Dim ln_ControlHours As Double
        Dim lb_WithinControlHours As Boolean
        Dim ln_ControlSoFar As Double
        Dim ln_ControlCheckHours As Double
        Dim ls_StopAtControlHours As String
        Dim ls_MsgStopAtControlHours As String
        Dim ldt_ActiveProject As DataTable
        Dim lobjTimeEntry As TimeEntry
        Dim ls_PasteArray2 As Char()

        ' A non-empty paste-special value holds 16 fields separated by character code 254. Fields
        ' 0 to 6 are flags parsed with CBool and fields 7 to 15 are raw values. A shorter string
        ' raises an index error here, before the Try block, so the error reaches the caller.
        If Session("pastespecial_okdetails") <> "" Then

            ls_dates = Nothing

            ls_PasteSpecialValue = Session("pastespecial_okdetails").ToString
            ' Split takes a Char array, so the single separator character is wrapped in a
            ' one-element array.
            ls_PasteArray2 = New Char(0) {}
            ls_PasteArray2(0) = Chr(254)

            ls_dates = ls_PasteSpecialValue.Split(ls_PasteArray2)

            ' The flag order is fixed: new date, new project, new employee, employee group, skip
            ' same employee, add days and subtract days. Each must be text that CBool accepts, or
            ' the conversion throws.
            lb_pastespecialDateOK = CBool(ls_dates(0))
            lb_pastespecialProjOK = CBool(ls_dates(1))
            lb_pastespecialEmployeeOK = CBool(ls_dates(2))
            lb_pastespecialEmpGroupOK = CBool(ls_dates(3))
            lb_pastespecialSkipSameEmpOK = CBool(ls_dates(4))
            lb_pastespecialAddDaysOK = CBool(ls_dates(5))
            lb_pastespecialSubtractDaysOK = CBool(ls_dates(6))
            ' The value fields follow in a fixed order too: date, project ID, employee ID, group
            ' ID, days to add, days to subtract, project name, bill rate and cost rate. They are
            ' kept as strings until used.
            ls_NEW_TE_Date = ls_dates(7)
            ls_NEW_projectid = ls_dates(8)
            ls_NEW_employeeID = ls_dates(9)
            ls_PastequeryEG_ID = ls_dates(10)
            ls_AddDays = ls_dates(11)
            ls_SubtractDays = ls_dates(12)
            ls_Pastequery_projectName = ls_dates(13)
            ls_NEW_billrate = ls_dates(14)
            ls_NEW_costrate = ls_dates(15)
        End If
        ' These two flags collect closing-date and project-start-date rejections across all rows,
        ' so each warning is shown at most once after the loops.
        lb_PrevClosingDate = False
        lb_PrevProjectStartDate = False

        ' Without copy permission the method exits before the Try block, so the Finally clean-up
        ' does not run. The paste-special Session value and fdt_PasteTC are then left as they
        ' were.
        If Session("fbAllowCopyPate") = False Then
            Alert.Show("You do not have permission to copy time.", "", False, "", Page.Title)
            Exit Sub
        End If

        ' Stored in a page field and read by both loops. When it is False, any entry with negative
        ' hours is skipped.
        fbAllowNegativeEntry = CBool(Session("AllowNegTE"))
        ' When the zero-hour setting is False, entries with zero TEHours or zero aHours are
        ' skipped in both loops.
        lb_ZeroHoursOkay = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_ALLOW_ZEROHOUR_ENTRY", "0", False, "", False)
        ll_Count = 0

        Try

            'Initialize variable
            lb_paste_empproj_value = False
            ' Resets every counter, flag and message, so nothing from an earlier state carries
            ' into this paste.
            ln_PasteCount = 0
            lb_PasteFromReporting = False
            lb_PastedFromEmpGroup = False
            ls_AllowedPaste = ""
            ln_AAProj = 0
            ln_AAEmp = 0
            lb_AllowPasteWhenMissingPermission = True
            ls_GuidIDs = ""
            ls_CheckStatus = ""

            '****** Populate DataSet with the rows from the FDT_CopyRows to the FDT_PasteTc *******
            fp_FillDatasetWithToBeCopiedRows()
            fbGridFillInProgress = True

            ' The replacement rates apply only when paste special replaces the employee. A rate
            ' field that CType cannot turn into a Single throws here, and the outer Catch logs it
            ' before any row is added.
            If Not fbCopyAsIs Then
                If lb_pastespecialEmployeeOK Then

                    lsingle_billrate = CType(ls_NEW_billrate, Single)
                    lsingle_costrate = CType(ls_NEW_costrate, Single)
                    lb_paste_empproj_value = True

                End If
            End If
            lb_PasteFromReporting = False

            ls_SaveProjRs = ""
            ' Lists the projects whose Project.EmployeeID is the current user. The
            ' project-manager-only test before each add looks up the copied row's project in this
            ' table.
            ldt_ActiveProject = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), "SELECT ProjectID,EmployeeID FROM Project WHERE EmployeeID='" & Replace(Session("gs_UserID").ToString, "'", "''") & "'", True)

            If Not fbCopyAsIs Then
                ' Group path: for each group member, every selected grid row is copied with that
                ' member as the employee and with the member's rates. Two members and three
                ' qualifying rows give six copies, up to the limit of 30.
                If lb_pastespecialEmpGroupOK Then
                    Dim cnAccounting As IDataReader = Nothing
                    Dim lb_SkipSameEmp As Boolean = lb_pastespecialSkipSameEmpOK
                    lb_PastedFromEmpGroup = True
                    Dim ls_getEMPfrmEG As String
                    ' Returns each member's ID, bill rate, and cost rate multiplied by the
                    ' overhead factor. A cost rate of 40 with a factor of 1.5 gives 60.
                    ls_getEMPfrmEG = "SELECT Employee.EmployeeID, Employee.EmpBillRate, Employee.EmpCostRate*Employee.OverheadFactor AS EmpCostRate FROM Employee INNER JOIN (EmployeeGroup INNER JOIN EmployeeGroupDetail ON EmployeeGroup.EGID = EmployeeGroupDetail.EGID) ON Employee.EmployeeID = EmployeeGroupDetail.EmployeeID WHERE EmployeeGroup.EGID='" & Replace(ls_PastequeryEG_ID, "'", "''") & "';"
                    Try
                        cnAccounting = gf_ExecuteReader(ls_getEMPfrmEG, CType(Session("cnGlobal"), OleDbConnection))
                        ' One pass of the grid loop runs per member. ls_SaveProjRs is cleared for
                        ' each member.
                        While cnAccounting.Read
                            ' The string date is converted to DateTime on assignment. An
                            ' unparsable date throws, and the inner Catch logs it, which ends the
                            ' group paste.
                            If ls_NEW_TE_Date <> "" Then
                                ldt_Closingdate = ls_NEW_TE_Date

                            End If
                            ls_SaveProjRs = ""

                            For ln_ItemCount = 0 To gridTE.Items.Count - 1

                                ' The project status is fetched per row. In this path both
                                ' branches below skip only unchecked rows, so a checked row is not
                                ' filtered by status here.
                                ls_CheckStatus = gf_ExecuteQueryScalar("select ProjectStatus from project where projectid='" & Replace(gridTE.Items(ln_ItemCount).Cells(5).Text.Trim, "'", "''") & "'", CType(Session("CnGlobal"), OleDb.OleDbConnection))
                                If CType(gridTE.Items(ln_ItemCount).FindControl("chkSelected"), CheckBox).Checked = False AndAlso ls_CheckStatus.ToLower <> "active" Then
                                    Continue For
                                ElseIf CType(gridTE.Items(ln_ItemCount).FindControl("chkSelected"), CheckBox).Checked = False Then
                                    Continue For
                                End If


                                ' In this path the hours columns are read by fixed index (10 and
                                ' 9). The grid path finds them by column name instead.
                                If fbAllowNegativeEntry = False AndAlso (CType(gridTE.Items(ln_ItemCount).Cells(10).Text, Double) < 0 Or CType(gridTE.Items(ln_ItemCount).Cells(9).Text, Double) < 0) Then
                                    Continue For
                                End If

                                If lb_ZeroHoursOkay = False AndAlso (CType(gridTE.Items(ln_ItemCount).Cells(10).Text, Double) = 0 Or CType(gridTE.Items(ln_ItemCount).Cells(9).Text, Double) = 0) Then
                                    Continue For
                                End If


                                ' With skip-same-employee on, a member whose ID equals the row's
                                ' employee (cell 4) gets no copy of that row.
                                If lb_SkipSameEmp And gridTE.Items(ln_ItemCount).Cells(4).Text = Trim(CType(cnAccounting.Item("EmployeeID"), String)) Then
                                    Continue For
                                Else
                                    ' The permission test uses the paste-special employee or the
                                    ' row's own employee, not the group member. Unless the DCAA or
                                    ' self-editing setting is on, the user may only copy entries
                                    ' for that employee when it is the user themselves.
                                    Dim ls_checkcopyemp As String
                                    ls_checkcopyemp = gridTE.Items(ln_ItemCount).Cells(4).Text

                                    If lb_pastespecialEmployeeOK = True Then
                                        ls_checkcopyemp = ls_NEW_employeeID
                                    Else
                                        ls_checkcopyemp = gridTE.Items(ln_ItemCount).Cells(4).Text
                                    End If
                                    If Not (Me.ViewState("DCAA_Compliant") = True Or Session("giTE_SelfEditingOnly") = True) AndAlso Session("gs_UserID") <> ls_checkcopyemp Then
                                        Continue For
                                    End If

                                End If

                                ' prevent te validation
                                If lb_pastespecialProjOK = True Then
                                    ' A prevent-TE rule on the replacement project applies to
                                    ' every copy. Exit Try leaves the member loop through the
                                    ' inner Finally and goes straight to saving the rows added so
                                    ' far.
                                    If PreventEntries(ls_NEW_projectid) Then
                                        ls_AllowedPaste = "Cannot paste entries, because Prevent TE Rule is ON for the selected " & Session("gs_Project_CusLabels_0")
                                        Exit Try
                                    Else

                                        ' The memo test reads the row's source project and the
                                        ' page memo box. When the box is empty, the whole group
                                        ' paste stops here, while the check below only skips the
                                        ' row.
                                        ls_SaveProjRs = gf_ExecuteQueryScalar("select MAX(TEMemoRequired) from project where ProjectID='" & Replace(gridTE.Items(ln_ItemCount).Cells(5).Text.Trim, "'", "''") & "'", CType(Session("CnGlobal"), OleDb.OleDbConnection))
                                        If ls_SaveProjRs <> "0" Then
                                            If txtTEMemo.Text.Trim = "" Then
                                                Alert.Show("Memo is requried field., Incomplete Entry", "", False, "", Page.Title)
                                                Exit Try
                                            End If
                                        End If
                                    End If
                                Else

                                    ' Without a project replacement, a prevent-TE rule on the
                                    ' source project skips only this row. The message is still
                                    ' shown after the save.
                                    If PreventEntries(gridTE.Items(ln_ItemCount).Cells(5).Text) Then
                                        ls_AllowedPaste = "Cannot paste some entries, because Prevent TE Rule is ON"
                                        Continue For
                                    Else

                                        ls_SaveProjRs = gf_ExecuteQueryScalar("select MAX(TEMemoRequired) from project where ProjectID='" & Replace(gridTE.Items(ln_ItemCount).Cells(5).Text.Trim, "'", "''") & "'", CType(Session("CnGlobal"), OleDb.OleDbConnection))
                                        If ls_SaveProjRs <> "0" Then
                                            If txtTEMemo.Text.Trim = "" Then
                                                Alert.Show("Memo is requried field., Incomplete Entry", "", False, "", Page.Title)
                                                Continue For
                                            End If
                                        End If
                                    End If
                                End If

                                ' Cell 2 holds the source TEID. The copy is cloned from the
                                ' matching fdt_PasteTC row, and a grid row with no match produces
                                ' no copy.
                                ls_pastequery_ClassID = gridTE.Items(ln_ItemCount).Cells(2).Text.Trim
                                lrow_PasteTCRows = fdt_PasteTC.Select("TEID='" & ls_pastequery_ClassID & "'")
                                lrow_Pasterow = fdt_PasteTC.NewRow()
                                If lrow_PasteTCRows.Length > 0 Then
                                    lrow_Pasterow.ItemArray = lrow_PasteTCRows(0).ItemArray
                                    ' A fresh GUID makes the clone a new entry. In this path each
                                    ' GUID is appended to whatever ViewState already holds.
                                    lrow_Pasterow.Item("TEID") = Guid.NewGuid
                                    Me.ViewState("ls_PastedeGuidIDs") += lrow_Pasterow.Item("TEID").ToString & ","
                                    ' Billing status, transaction link and timestamps are reset,
                                    ' so the copy starts unbilled, with times taken as UTC now.
                                    lrow_Pasterow.Item("TEBillStatus") = "N"
                                    lrow_Pasterow.Item("TransactionID") = System.DBNull.Value
                                    lrow_Pasterow.Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                                    lrow_Pasterow.Item("CreatedOn") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                                    ' The group member's rates replace the rates copied from the
                                    ' source entry.
                                    lrow_Pasterow.Item("TEBillRate") = cnAccounting.Item("EmpBillRate")
                                    lrow_Pasterow.Item("TECostRate") = cnAccounting.Item("EmpCostRate")

                                    Dim lsAA_emp, lsAA_proj As String
                                    ' Project auto-approval is read from the source project. An
                                    ' empty result counts as False.
                                    lsAA_proj = gf_ExecuteQueryScalar("select AutoApproveTE from project where projectid='" & Replace(gridTE.Items(ln_ItemCount).Cells(5).Text.Trim, "'", "''") & "'", CType(Session("CnGlobal"), OleDb.OleDbConnection))
                                    If lsAA_proj <> "" Then
                                        ln_AAProj = CType(lsAA_proj, Boolean)
                                    Else
                                        ln_AAProj = False
                                    End If

                                    ' Employee auto-approval is looked up only when view-by index
                                    ' 0 is selected and txtEmpProj has text. Otherwise ln_AAEmp
                                    ' keeps its previous value.
                                    If txtEmpProj.Text.Trim <> "" Then
                                        If cmbViewBy.SelectedIndex = 0 Then
                                            lsAA_emp = gf_ExecuteQueryScalar("select MAX(AutoApproveTime) from employee where employeeid='" & Replace(txtEmpProj.Text.Trim, "'", "''") & "'", CType(Session("CnGlobal"), OleDb.OleDbConnection))
                                            If lsAA_emp <> "" Then
                                                ln_AAEmp = CType(lsAA_emp, Boolean)
                                            Else
                                                ln_AAEmp = False
                                            End If

                                        End If
                                    End If
                                    lb_AllowPasteWhenMissingPermission = CType(Session("giAllowToApproveTEs"), Boolean)

                                    ' Auto-approval needs a project or employee flag and the
                                    ' user's approval permission. The copy is then posted (-1) and
                                    ' approved by the current user, and otherwise it starts
                                    ' unposted and not submitted.
                                    If (ln_AAProj = True Or ln_AAEmp = True) And lb_AllowPasteWhenMissingPermission = True Then
                                        lrow_Pasterow.Item("TEPosted") = -1
                                        lrow_Pasterow.Item("ApprovalStatus") = 2 'Auto approved
                                        lrow_Pasterow.Item("ApprovedBy") = Session("gs_UserID")
                                    Else
                                        lrow_Pasterow.Item("TEPosted") = 0
                                        lrow_Pasterow.Item("ApprovalStatus") = 0 'Not Submitted
                                        lrow_Pasterow.Item("ApprovedBy") = ""
                                    End If


                                    ' Date changes apply in order: fixed date, then added days,
                                    ' then subtracted days. With the new date D, adding 5 and
                                    ' subtracting 2 stores D plus 3.
                                    If lb_pastespecialDateOK Then
                                        ldt_Closingdate = ls_NEW_TE_Date
                                        lrow_Pasterow.Item("TEDate") = ldt_Closingdate
                                    End If

                                    If lb_pastespecialAddDaysOK And ls_AddDays <> "" Then
                                        ldt_Closingdate = lrow_Pasterow.Item("TEDate")
                                        ldt_Closingdate = ldt_Closingdate.AddDays(CDbl(ls_AddDays))
                                        lrow_Pasterow.Item("TEDate") = ldt_Closingdate
                                    End If

                                    If lb_pastespecialSubtractDaysOK And ls_SubtractDays <> "" Then
                                        ldt_Closingdate = lrow_Pasterow.Item("TEDate")
                                        ldt_Closingdate = ldt_Closingdate.AddDays(-1 * CDbl(ls_SubtractDays))
                                        lrow_Pasterow.Item("TEDate") = ldt_Closingdate
                                    End If

                                    ' A copy dated on or before the closing date is dropped, since
                                    ' the test is less than or equal, and the warning flag is set.
                                    If Session("gs_ClosingDate").ToString.Trim <> "" Then
                                        If CDate(lrow_Pasterow.Item("TEDate")).Date <= CDate(Session("gs_ClosingDate")) Then
                                            lb_PrevClosingDate = True
                                            Continue For
                                        End If
                                    End If

                                    ' A True result marks the row as outside the project
                                    ' start-date rule, and the row is not added. The test uses the
                                    ' source row's project and the copy's date.
                                    If Me.ViewState("ALLOW_ENTRY_ON_AND_AFTER_PSD") = True AndAlso mdlGProc.gf_AllowTimeExpAfterProjectStartDate(gridTE.Items(ln_ItemCount).Cells(5).Text.Trim, CDate(lrow_Pasterow.Item("TEDate"))) Then
                                        lb_PrevProjectStartDate = True
                                    Else
                                        ' Moving the copy to another project also sets its name.
                                        ' Marketing and overhead contract types (compared in upper
                                        ' case) force TEBill to False.
                                        If lb_pastespecialProjOK = True Then

                                            lrow_Pasterow.Item("ProjectID") = ls_NEW_projectid
                                            lrow_Pasterow.Item("ProjectName") = ls_Pastequery_projectName
                                            ls_ProjTyep = UCase(ProjContractType(lrow_Pasterow.Item("ProjectID")))
                                            If ls_ProjTyep = "MARKETING" Or ls_ProjTyep = "OVERHEAD" Then
                                                lrow_Pasterow.Item("TEBill") = False
                                            End If
                                        End If
                                        ' Every copy in this path belongs to the group member,
                                        ' whatever the paste-special employee field holds.
                                        lrow_Pasterow.Item("EmployeeID") = cnAccounting.Item("EmployeeID")

                                        ' IsSub becomes -1 only when the employee's value reads
                                        ' "-1", and 0 otherwise. A failed lookup is ignored, so
                                        ' the copied value stays.
                                        Try
                                            ls_PasteQuery = "SELECT IsSub FROM Employee WHERE EmployeeID = '" & Replace(lrow_Pasterow.Item("EmployeeID").ToString, "'", "''") & "';"
                                            ls_IsSub = gf_ExecuteQueryScalar(ls_PasteQuery, CType(Session("CnGlobal"), OleDb.OleDbConnection))
                                            If ls_IsSub = "-1" Then
                                                lrow_Pasterow.Item("IsSub") = -1
                                            Else
                                                lrow_Pasterow.Item("IsSub") = 0
                                            End If

                                        Catch ex As Exception

                                        End Try

                                        ' The TimeEntry helper is built for the connection's
                                        ' database type: JET maps to MSAccess and anything else to
                                        ' SQL. It carries the copy's project, taxes, rates, hours
                                        ' and class into the stop-limit check.
                                        If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                                            lobjTimeEntry = New TimeEntry(CType(Session("cnGlobal"), OleDbConnection), BQWS_DataBaseType.MSAccess)
                                        Else
                                            lobjTimeEntry = New TimeEntry(CType(Session("cnGlobal"), OleDbConnection), BQWS_DataBaseType.SQL)
                                        End If

                                        lobjTimeEntry.EvaluateTEBillableOnly = fb_EvaluateTEBillableOnly
                                        lobjTimeEntry.EvaluateApplyToBHoursOnly = fb_ApplyToBHoursOnly

                                        lobjTimeEntry.ProjectTable = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), "SELECT * FROM Project WHERE ProjectID='" & Replace(lrow_Pasterow.Item("ProjectID").ToString, "'", "''") & "'", 0, 10, 10, False)
                                        lobjTimeEntry.Tax1 = lrow_Pasterow.Item("TeTax1")
                                        lobjTimeEntry.Tax2 = lrow_Pasterow.Item("TeTax2")
                                        lobjTimeEntry.Tax3 = lrow_Pasterow.Item("TeTax3")
                                        lobjTimeEntry.BillRate = lrow_Pasterow.Item("TEBillRate")
                                        lobjTimeEntry.CostRate = lrow_Pasterow.Item("TECostRate")
                                        lobjTimeEntry.TEHours = lrow_Pasterow.Item("TEHours")
                                        lobjTimeEntry.ClassID = lrow_Pasterow.Item("ClassID").ToString

                                        ' A copy over the stop limit is skipped. With view-by
                                        ' index 1 the grid loop ends for this member, and the
                                        ' member loop goes on.
                                        If ff_ExceededToStopLimitPasteTE(lobjTimeEntry) = True Then
                                            If cmbViewBy.SelectedIndex = 1 Then
                                                Exit For
                                            End If
                                            Continue For
                                        End If

                                        ln_ControlHours = 0
                                        ln_ControlCheckHours = CDbl(lrow_Pasterow.Item("aHours"))
                                        ln_ControlSoFar = 0

                                        ' The TEID and TEDate passed here are the copy's new
                                        ' values, so the control-hours figures are worked out for
                                        ' the new entry.
                                        gp_ControlHoursUnits(lrow_Pasterow.Item("ProjectID").ToString & "", lrow_Pasterow.Item("EmployeeID").ToString & "", lrow_Pasterow.Item("ActivityID").ToString & "", 0, ln_ControlHours, ln_ControlSoFar, lb_WithinControlHours, lrow_Pasterow.Item("TEID").ToString & "", lrow_Pasterow.Item("TEDate").ToString & "")
                                        If lb_WithinControlHours AndAlso ln_ControlSoFar > 0 Then
                                            ' Blocks when control hours plus this copy's aHours
                                            ' exceed the assigned total. With 40 assigned, 38
                                            ' recorded and 4 copied, 40 minus 42 gives -2, so the
                                            ' message reports an excess of 2.
                                            If ln_ControlSoFar - (ln_ControlHours + ln_ControlCheckHours) < 0 Then
                                                ls_StopAtControlHours = gf_ExecuteQueryScalar("SELECT StopatCtrlHrs FROM Project WHERE ProjectID = '" & Replace(lrow_Pasterow.Item("ProjectID").ToString, "'", "''") & "';", CType(Session("CnGlobal"), OleDb.OleDbConnection))
                                                ' Only a project whose StopatCtrlHrs reads "-1"
                                                ' rejects the copy. On other projects the excess is
                                                ' allowed without a message.
                                                If ls_StopAtControlHours = "-1" Then
                                                    ls_MsgStopAtControlHours = "By recording this time you have exceeded the assigned " & ln_ControlSoFar.ToString & " hours "
                                                    ls_MsgStopAtControlHours &= "by " & ln_ControlHours + ln_ControlCheckHours - ln_ControlSoFar & " hours.\n\n"
                                                    ls_MsgStopAtControlHours += "The settings for this " & Session("gs_Project_CusLabels_0") & " prevent you from recording time beyond the\n"
                                                    ls_MsgStopAtControlHours += "assigned hours. Please contact your supervisor."
                                                    Alert.Show(ls_MsgStopAtControlHours, "", False, "", Page.Title)
                                                    Continue For
                                                End If
                                            End If
                                        End If

                                        ' Memo is checked again against the copy's final project,
                                        ' using the memo copied in the row. A required but empty
                                        ' memo skips only this row.
                                        ls_SaveProjRs = gf_ExecuteQueryScalar("select MAX(TEMemoRequired) from project where ProjectID='" & Replace(lrow_Pasterow.Item("ProjectID").ToString, "'", "''") & "'", CType(Session("CnGlobal"), OleDb.OleDbConnection))
                                        If ls_SaveProjRs <> "0" Then
                                            If lrow_Pasterow.Item("TEmemo") & "" = "" Then
                                                Alert.Show("Memo is requried field, Incomplete Entry", "", False, "", Page.Title)
                                                Continue For
                                            End If
                                        End If

                                        ' A copy that fp_AllowBeyondSysTime rejects is dropped
                                        ' with no message.
                                        If fp_AllowBeyondSysTime(lrow_Pasterow.Item("TEDate")) Then

                                            ' Accounting links and linked-file flags are cleared,
                                            ' so the copy is not tied to the source's links.
                                            ' VendorBillID is cleared only in the grid path.
                                            lrow_Pasterow.Item("QBLinkID") = DBNull.Value
                                            lrow_Pasterow.Item("WUD") = 1
                                            lrow_Pasterow.Item("Linked") = 0
                                            lrow_Pasterow.Item("HasLinkedFiles") = 0

                                            ' With the project-manager-only rule on, the copy is
                                            ' kept when it belongs to the current user or its
                                            ' project is listed in ldt_ActiveProject.
                                            If Session("gi_TEAllow_RUD_ProjMgrOnly") <> True OrElse lrow_Pasterow.Item("EmployeeID") = Session("gs_UserID").ToString OrElse ldt_ActiveProject.Select("ProjectID='" & Replace(lrow_Pasterow.Item("ProjectID").ToString, "'", "''") & "'").Length <> 0 Then
                                                ' The cap is tested before adding: once 30 rows are
                                                ' in, the next qualifying copy raises the count to
                                                ' 31 and is not added.
                                                If ln_PasteCount >= 30 Then
                                                    ln_PasteCount += 1
                                                    Exit For
                                                End If
                                                ' ls_PasteArray gathers project IDs for the copies.
                                                ' The first ID is stored unconditionally, and later
                                                ' ones when BinarySearch does not report them.
                                                fdt_PasteTC.Rows.Add(lrow_Pasterow)
                                                If ll_Count > 0 Then
                                                    If Array.BinarySearch(ls_PasteArray, lrow_Pasterow.Item("ProjectID")) < 0 Then
                                                        ReDim Preserve ls_PasteArray(ll_Count)
                                                        ls_PasteArray(ll_Count) = CType(lrow_Pasterow.Item("ProjectID"), String)
                                                        ll_Count += 1
                                                    End If
                                                Else
                                                    ReDim Preserve ls_PasteArray(ll_Count)
                                                    ls_PasteArray(ll_Count) = CType(lrow_Pasterow.Item("ProjectID"), String)
                                                    ll_Count += 1
                                                End If
                                                ln_PasteCount += 1
                                                If (cmbViewBy.SelectedIndex = 1 Or lb_pastespecialProjOK = True) And lb_PasteFromReporting Then
                                                    Exit For
                                                Else
                                                    ' A 31st copy is not added (tested before the add).
                                                    ' Exit For leaves the grid loop, and the member loop
                                                    ' then ends too.
                                                    If ln_PasteCount > 30 Then
                                                        Exit For
                                                    End If
                                                End If
                                            End If

                                        End If
                                    End If
                                End If
                            Next ln_ItemCount
                            If ln_PasteCount > 30 Then
                                Exit While
                            End If
                        End While
                        Exit Try
                    Catch ex As Exception
                        ' Errors in the group path are logged and not rethrown. Rows added before
                        ' the error are still saved by the Update below.
                        gp_LogExceptionHandler(ex, False, "")
                    Finally
                        ' Closing the reader in Finally covers normal exit, Exit Try and
                        ' exceptions alike.
                        gp_CloseReader(cnAccounting)
                    End Try
                    gp_CloseReader(cnAccounting)
                End If
            End If

            'Paste row with match Criteria If Employee, Project, Activity Is given
            If (fbCopyAsIs Or (Not IsNothing(Session("pastespecial_okdetails")))) And Not lb_PastedFromEmpGroup Then
                For ln_ItemCount = 0 To gridTE.Items.Count - 1
                    If lb_pastespecialProjOK = True Then
                        ' The status comes from the replacement project when there is one,
                        ' otherwise from the source. Here an unchecked row or any status other
                        ' than active (case-insensitive) is skipped.
                        ls_CheckStatus = gf_ExecuteQueryScalar("select ProjectStatus from project where projectid='" & Replace(ls_NEW_projectid, "'", "''") & "'", CType(Session("CnGlobal"), OleDb.OleDbConnection))
                    Else
                        ls_CheckStatus = gf_ExecuteQueryScalar("select ProjectStatus from project where projectid='" & Replace(gridTE.Items(ln_ItemCount).Cells(5).Text.Trim, "'", "''") & "'", CType(Session("CnGlobal"), OleDb.OleDbConnection))
                    End If

                    If CType(gridTE.Items(ln_ItemCount).FindControl("chkSelected"), CheckBox).Checked = False Or ls_CheckStatus.ToLower <> "active" Then
                        Continue For
                    End If
                    ' The hours columns are found by name through gp_GetCellIndex, so the tests
                    ' still work if the columns move.
                    If fbAllowNegativeEntry = False AndAlso (CType(gridTE.Items(ln_ItemCount).Cells(mdlWebUI.gp_GetCellIndex(gridTE, "TEHours")).Text, Double) < 0 Or CType(gridTE.Items(ln_ItemCount).Cells(mdlWebUI.gp_GetCellIndex(gridTE, "aHours")).Text, Double) < 0) Then
                        Continue For
                    End If

                    If lb_ZeroHoursOkay = False AndAlso (CType(gridTE.Items(ln_ItemCount).Cells(mdlWebUI.gp_GetCellIndex(gridTE, "TEHours")).Text, Double) = 0 Or CType(gridTE.Items(ln_ItemCount).Cells(mdlWebUI.gp_GetCellIndex(gridTE, "aHours")).Text, Double) = 0) Then
                        Continue For
                    End If

                    Dim ls_checkempid As String = gridTE.Items(ln_ItemCount).Cells(4).Text.Trim
                    Dim ls_checkprojid As String = gridTE.Items(ln_ItemCount).Cells(5).Text.Trim

                    ' Paste special checks the employee permission against the replacement
                    ' employee when one is given. Copy-as-is checks the row's own employee
                    ' instead.
                    If Not fbCopyAsIs Then

                        ls_checkprojid = gridTE.Items(ln_ItemCount).Cells(5).Text.Trim
                        If lb_pastespecialEmployeeOK = True Then
                            ls_checkempid = ls_NEW_employeeID
                        Else
                            ls_checkempid = gridTE.Items(ln_ItemCount).Cells(4).Text.Trim
                        End If
                        If Not (Me.ViewState("DCAA_Compliant") = True Or Session("giTE_SelfEditingOnly") = True) AndAlso Session("gs_UserID") <> ls_checkempid Then
                            Continue For
                        End If

                        If lb_pastespecialProjOK = True Then
                            ' A prevent-TE rule on the replacement project ends the whole loop.
                            ' Rows added before this point are still saved.
                            If PreventEntries(ls_NEW_projectid) Then
                                ls_checkprojid = ls_NEW_projectid
                                ls_AllowedPaste = "Cannot paste entries, because Prevent TE Rule is ON for the selected " & Session("gs_Project_CusLabels_0")
                                Exit For
                            End If
                        Else

                            If PreventEntries(gridTE.Items(ln_ItemCount).Cells(5).Text.Trim) Then
                                ls_checkprojid = gridTE.Items(ln_ItemCount).Cells(5).Text.Trim
                                ls_AllowedPaste = "Cannot paste some entries, because Prevent TE Rule is ON"
                                Continue For
                            End If
                        End If

                        ' The source project's prevent-TE rule is tested whether or not the
                        ' project is replaced, so such a row is skipped in either case.
                        If PreventEntries(gridTE.Items(ln_ItemCount).Cells(5).Text.Trim) Then
                            ls_checkprojid = gridTE.Items(ln_ItemCount).Cells(5).Text.Trim
                            ls_AllowedPaste = "Cannot paste some entries, because Prevent TE Rule is ON"
                            Continue For
                        End If
                    Else
                        If Not (Me.ViewState("DCAA_Compliant") = True Or Session("giTE_SelfEditingOnly") = True) AndAlso Session("gs_UserID") <> ls_checkempid Then
                            Continue For
                        End If

                        If PreventEntries(gridTE.Items(ln_ItemCount).Cells(5).Text.Trim) Then
                            ls_AllowedPaste = "Cannot paste some entries, because Prevent TE Rule is ON"
                            Continue For
                        End If
                    End If


                    ' For copy-as-is the closing date is tested on the source date in cell 3. For
                    ' paste special it is tested further down, after the date has been changed.
                    If fbCopyAsIs Then

                        If Session("gs_ClosingDate").ToString.Trim <> "" Then
                            If CDate(gridTE.Items(ln_ItemCount).Cells(3).Text.Trim) <= CDate(Session("gs_ClosingDate")) Then
                                lb_PrevClosingDate = True
                                Continue For
                            End If
                        End If
                    End If

                    ' The project-start-date rule is tested on the source date here. With paste
                    ' special it is tested again on the changed date.
                    If Me.ViewState("ALLOW_ENTRY_ON_AND_AFTER_PSD") = True AndAlso mdlGProc.gf_AllowTimeExpAfterProjectStartDate(gridTE.Items(ln_ItemCount).Cells(5).Text.Trim, gridTE.Items(ln_ItemCount).Cells(3).Text.Trim) Then
                        lb_PrevProjectStartDate = True
                        Continue For
                    End If

                    lrow_Pasterow = fdt_PasteTC.NewRow
                    ls_pastequery_ClassID = gridTE.Items(ln_ItemCount).Cells(2).Text.Trim
                    lrow_PasteTCRows = fdt_PasteTC.Select("TEID='" & ls_pastequery_ClassID & "'")
                    If lrow_PasteTCRows.Length > 0 Then
                        lrow_Pasterow.ItemArray = lrow_PasteTCRows(0).ItemArray
                        lrow_Pasterow.Item("TEID") = Guid.NewGuid
                        ' The GUIDs from this loop replace the ViewState value, so it holds only
                        ' this paste's new TEIDs.
                        ls_GuidIDs &= lrow_Pasterow.Item("TEID").ToString & ","
                        Me.ViewState("ls_PastedeGuidIDs") = ls_GuidIDs
                        lrow_Pasterow.Item("TEBillStatus") = "N"
                        lrow_Pasterow.Item("TransactionID") = System.DBNull.Value
                        lrow_Pasterow.Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                        lrow_Pasterow.Item("CreatedOn") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                        ' Replacement rates apply only when paste special replaces the employee,
                        ' as set up before the loops.
                        If lb_paste_empproj_value = True Then
                            lrow_Pasterow.Item("TEBillRate") = lsingle_billrate
                            lrow_Pasterow.Item("TECostRate") = lsingle_costrate
                        End If

                        Dim lsAA_emp As String
                        ' Auto-approval follows the same rule as the group path: a project or
                        ' employee flag plus the user's approval permission.
                        ls_ProjectMark = gf_ExecuteQueryScalar("SELECT AutoApproveTE FROM project WHERE projectid='" & Replace(gridTE.Items(ln_ItemCount).Cells(5).Text.Trim, "'", "''") & "'", CType(Session("CnGlobal"), OleDb.OleDbConnection))
                        If ls_ProjectMark <> "" Then
                            ln_AAProj = CType(ls_ProjectMark, Boolean)
                        Else
                            ln_AAProj = False
                        End If

                        If txtEmpProj.Text.Trim <> "" Then
                            If cmbViewBy.SelectedIndex = 0 Then

                                lsAA_emp = gf_ExecuteQueryScalar("SELECT MAX(AutoApproveTime) FROM employee WHERE employeeid='" & Replace(txtEmpProj.Text.Trim, "'", "''") & "'", CType(Session("CnGlobal"), OleDb.OleDbConnection))
                                If lsAA_emp <> "" Then
                                    ln_AAEmp = CType(lsAA_emp, Boolean)
                                Else
                                    ln_AAEmp = False
                                End If

                            End If

                        End If

                        lb_AllowPasteWhenMissingPermission = CType(Session("giAllowToApproveTEs"), Boolean)
                        If (ln_AAProj = True Or ln_AAEmp = True) And lb_AllowPasteWhenMissingPermission = True Then
                            lrow_Pasterow.Item("TEPosted") = -1
                            lrow_Pasterow.Item("ApprovalStatus") = 2 'Auto approved
                            lrow_Pasterow.Item("ApprovedBy") = Session("gs_UserID")
                        Else
                            lrow_Pasterow.Item("TEPosted") = 0
                            lrow_Pasterow.Item("ApprovalStatus") = 0 'Not Submitted
                            lrow_Pasterow.Item("ApprovedBy") = ""
                        End If

                        ' Paste-special changes (date shift, closing-date test, project swap and
                        ' employee swap) apply only when fbCopyAsIs is False. A copy-as-is row
                        ' keeps its source values.
                        If Not fbCopyAsIs Then
                            If lb_pastespecialDateOK Then
                                ldt_Closingdate = ls_NEW_TE_Date
                                lrow_Pasterow.Item("TEDate") = ldt_Closingdate
                            End If

                            ' Adding days follows any fixed date and comes before subtracting, so
                            ' both shifts combine. With the source date S, adding 7 gives S plus
                            ' 7.
                            If lb_pastespecialAddDaysOK And ls_AddDays <> "" Then
                                ldt_Closingdate = lrow_Pasterow.Item("TEDate")
                                ldt_Closingdate = ldt_Closingdate.AddDays(CDbl(ls_AddDays))
                                lrow_Pasterow.Item("TEDate") = ldt_Closingdate
                            End If

                            If lb_pastespecialSubtractDaysOK And ls_SubtractDays <> "" Then
                                ldt_Closingdate = lrow_Pasterow.Item("TEDate")
                                ldt_Closingdate = ldt_Closingdate.AddDays(-1 * CDbl(ls_SubtractDays))
                                lrow_Pasterow.Item("TEDate") = ldt_Closingdate
                            End If

                            If Session("gs_ClosingDate").ToString.Trim <> "" Then
                                If CDate(lrow_Pasterow.Item("TEDate")).Date <= CDate(Session("gs_ClosingDate")) Then
                                    lb_PrevClosingDate = True
                                    Continue For
                                End If
                            End If

                            ' The start-date rule is checked against the source row's project,
                            ' using the shifted date.
                            If Me.ViewState("ALLOW_ENTRY_ON_AND_AFTER_PSD") = True AndAlso mdlGProc.gf_AllowTimeExpAfterProjectStartDate(gridTE.Items(ln_ItemCount).Cells(5).Text.Trim, CDate(lrow_Pasterow.Item("TEDate"))) Then
                                lb_PrevProjectStartDate = True
                                Continue For
                            End If

                            If lb_pastespecialProjOK = True Then
                                lrow_Pasterow.Item("ProjectID") = ls_NEW_projectid
                                lrow_Pasterow.Item("ProjectName") = ls_Pastequery_projectName
                                ls_ProjTyep = UCase(ProjContractType(lrow_Pasterow.Item("ProjectID")))
                                If ls_ProjTyep = "MARKETING" Or ls_ProjTyep = "OVERHEAD" Then
                                    lrow_Pasterow.Item("TEBill") = False
                                End If
                            End If

                            ' The employee is replaced only together with the rates, because both
                            ' hang on lb_paste_empproj_value.
                            If lb_paste_empproj_value Then
                                lrow_Pasterow.Item("EmployeeID") = ls_NEW_employeeID
                            End If
                        End If

                        ' Builds the stop-limit check the same way as in the group path.
                        If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                            lobjTimeEntry = New TimeEntry(CType(Session("cnGlobal"), OleDbConnection), BQWS_DataBaseType.MSAccess)
                        Else
                            lobjTimeEntry = New TimeEntry(CType(Session("cnGlobal"), OleDbConnection), BQWS_DataBaseType.SQL)
                        End If

                        lobjTimeEntry.EvaluateTEBillableOnly = fb_EvaluateTEBillableOnly
                        lobjTimeEntry.EvaluateApplyToBHoursOnly = fb_ApplyToBHoursOnly

                        lobjTimeEntry.ProjectTable = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), "SELECT * FROM Project WHERE ProjectID='" & Replace(lrow_Pasterow.Item("ProjectID").ToString, "'", "''") & "'", 0, 10, 10, False)
                        lobjTimeEntry.Tax1 = lrow_Pasterow.Item("TeTax1")
                        lobjTimeEntry.Tax2 = lrow_Pasterow.Item("TeTax2")
                        lobjTimeEntry.Tax3 = lrow_Pasterow.Item("TeTax3")
                        lobjTimeEntry.BillRate = lrow_Pasterow.Item("TEBillRate")
                        lobjTimeEntry.CostRate = lrow_Pasterow.Item("TECostRate")
                        lobjTimeEntry.TEHours = lrow_Pasterow.Item("TEHours")
                        lobjTimeEntry.ClassID = lrow_Pasterow.Item("ClassID").ToString

                        ' With view-by index 1 a stop-limit breach ends the whole loop. Otherwise
                        ' only this row is skipped.
                        If ff_ExceededToStopLimitPasteTE(lobjTimeEntry) = True Then
                            If cmbViewBy.SelectedIndex = 1 Then
                                Exit For
                            End If
                            Continue For
                        End If

                        ln_ControlHours = 0
                        ln_ControlCheckHours = CDbl(lrow_Pasterow.Item("aHours"))
                        ln_ControlSoFar = 0

                        gp_ControlHoursUnits(lrow_Pasterow.Item("ProjectID").ToString & "", lrow_Pasterow.Item("EmployeeID").ToString & "", lrow_Pasterow.Item("ActivityID").ToString & "", 0, ln_ControlHours, ln_ControlSoFar, lb_WithinControlHours, lrow_Pasterow.Item("TEID").ToString & "", lrow_Pasterow.Item("TEDate").ToString & "")
                        ' Control hours are checked as in the group path: the copy is refused only
                        ' when the total would exceed the assigned hours and the project stops
                        ' there.
                        If lb_WithinControlHours AndAlso ln_ControlSoFar > 0 Then
                            If ln_ControlSoFar - (ln_ControlHours + ln_ControlCheckHours) < 0 Then
                                ls_StopAtControlHours = gf_ExecuteQueryScalar("SELECT StopatCtrlHrs FROM Project WHERE ProjectID = '" & Replace(lrow_Pasterow.Item("ProjectID").ToString, "'", "''") & "';", CType(Session("CnGlobal"), OleDb.OleDbConnection))
                                If ls_StopAtControlHours = "-1" Then
                                    ls_MsgStopAtControlHours = "By recording this time you have exceeded the assigned " & ln_ControlSoFar.ToString & " hours "
                                    ls_MsgStopAtControlHours &= "by " & ln_ControlHours + ln_ControlCheckHours - ln_ControlSoFar & " hours.\n\n"
                                    ls_MsgStopAtControlHours += "The settings for this " & Session("gs_Project_CusLabels_0") & " prevent you from recording time beyond the\n"
                                    ls_MsgStopAtControlHours += "assigned hours. Please contact your supervisor.\n"
                                    Alert.Show(ls_MsgStopAtControlHours, "", False, "", Page.Title)
                                    Continue For
                                End If
                            End If
                        End If

                        ' The memo requirement is checked against the copy's final project and its
                        ' copied memo.
                        ls_SaveProjRs = gf_ExecuteQueryScalar("select MAX(TEMemoRequired) from project where ProjectID='" & Replace(lrow_Pasterow.Item("ProjectID").ToString, "'", "''") & "'", CType(Session("CnGlobal"), OleDb.OleDbConnection))
                        If ls_SaveProjRs <> "0" Then
                            If lrow_Pasterow.Item("TEmemo") & "" = "" Then
                                Alert.Show("Memo is requried field, Incomplete Entry", "", False, "", Page.Title)
                                Continue For
                            End If
                        End If

                        If fp_AllowBeyondSysTime(lrow_Pasterow.Item("TEDate")) Then

                            lrow_Pasterow.Item("QBLinkID") = DBNull.Value
                            lrow_Pasterow.Item("WUD") = 1
                            lrow_Pasterow.Item("Linked") = 0
                            lrow_Pasterow.Item("HasLinkedFiles") = 0
                            ' The vendor bill link is cleared here as well, so a copied entry is
                            ' not attached to the source's vendor bill.
                            lrow_Pasterow.Item("VendorBillID") = DBNull.Value

                            ' Same ownership rule and 30-row cap as in the group path. The 31st
                            ' qualifying copy is counted and the loop ends.
                            If Session("gi_TEAllow_RUD_ProjMgrOnly") <> True OrElse lrow_Pasterow.Item("EmployeeID") = Session("gs_UserID").ToString OrElse ldt_ActiveProject.Select("ProjectID='" & Replace(lrow_Pasterow.Item("ProjectID").ToString, "'", "''") & "'").Length <> 0 Then
                                If ln_PasteCount >= 30 Then
                                    ln_PasteCount += 1
                                    Exit For
                                End If
                                fdt_PasteTC.Rows.Add(lrow_Pasterow)
                                If ll_Count > 0 Then
                                    If Array.BinarySearch(ls_PasteArray, lrow_Pasterow.Item("ProjectID")) < 0 Then
                                        ReDim Preserve ls_PasteArray(ll_Count)
                                        ls_PasteArray(ll_Count) = CType(lrow_Pasterow.Item("ProjectID"), String)
                                        ll_Count += 1
                                    End If
                                Else
                                    ReDim Preserve ls_PasteArray(ll_Count)
                                    ls_PasteArray(ll_Count) = CType(lrow_Pasterow.Item("ProjectID"), String)
                                    ll_Count += 1
                                End If
                                ln_PasteCount += 1

                                ' For copy-as-is only the 30-row cap can end the loop at this
                                ' point.
                                If Not fbCopyAsIs AndAlso ((cmbViewBy.SelectedIndex = 1 Or lb_pastespecialProjOK = True) And lb_PasteFromReporting) Then
                                    Exit For
                                Else
                                    If ln_PasteCount > 30 Then
                                        Exit For
                                    End If
                                End If
                            End If

                        End If

                    End If

                Next ln_ItemCount
            End If
            'Update the DataSet with the information in the FDT_PasteTecs into the GDT_TempTimeExpense
            fda_CopyPaste.Update(fdt_PasteTC)
            ' When rows were skipped by the prevent-TE rule and nothing was pasted, the message
            ' changes to the general one. With 0 pasted the user sees that nothing could be
            ' pasted.
            If ls_AllowedPaste.Trim <> "" Then
                If ln_PasteCount < 1 Then ls_AllowedPaste = "Cannot paste, because Prevent TE Rule is ON"
                Alert.Show(ls_AllowedPaste, "", False, "", Page.Title)
            End If

            ' Each warning is shown once, however many rows were refused for that reason.
            If lb_PrevClosingDate Then
                Alert.Show("Time entries with date prior to the closing date were not copied.", "", False, "", Page.Title)
            End If

            If lb_PrevProjectStartDate Then
                Alert.Show("Your settings prevent you from entering a date before " & Session("gs_Project_CusLabels_0") & " start date.", "", False, "", Page.Title)
            End If

            ' Reached once a 31st copy qualifies; that copy is not saved.
            If ln_PasteCount > 30 Then
                Alert.Show("Only 30 items can be pasted at a time,other entries were skipped.", "", False, "", Page.Title)
            End If

            ' Clears the row styling on every grid item before the refresh.
            ln_ItemCount = 0
            For ln_ItemCount = 0 To gridTE.Items.Count - 1
                gridTE.Items(ln_ItemCount).CssClass = ""
            Next ln_ItemCount


            ' The session sort puts the most recently updated entries first, so the refresh shows
            ' the new copies at the top.
            Session("TCSV_OrderBy") = "ORDER BY TimeEntry.LastUpdated DESC,TimeEntry.CreatedOn ASC"
            ' Reloads the current grid page, then clears the selection so no row stays
            ' highlighted.
            fp_Refresh(gridTE.CurrentPageIndex)
            gridTE.SelectedIndex = -1
        Catch ex As Exception
            ' An exception carrying exactly this message text is ignored without logging. Every
            ' other exception is logged without being rethrown.
            If ex.Message = "Index was outside the bounds of the array." Then
            Else
                gp_LogExceptionHandler(ex, False, "")
            End If
        Finally
            ' Runs after both success and failure, so the paste-special settings apply to one
            ' paste only and fdt_PasteTC must be filled again next time.
            Session("pastespecial_okdetails") = Nothing
            fdt_PasteTC = Nothing
        End Try

    End Sub


End Class
