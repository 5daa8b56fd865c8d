' Re-prices the time entries a user has ticked on the grid's current page. It loads every
' TimeEntry row that matches the session's saved filter and sort order, then finds the row for
' each checked grid line by the ID in that line's third cell. Each row then goes through
' date-window, ownership, closing-date, permission, approval, posted and billed checks, and any
' failed check skips the row without a message. Rows that pass get new rates from
' mdlGProc.gp_GetCorrectRates, a UTC LastUpdated stamp and an event-log line. Changed rows are
' saved in one adapter update, affected vendor bills are re-posted through mdlAP, and the page
' gets either a restriction alert or a success message as script.
Imports System.Web.UI.WebControls

Partial Public Class TC1_AJAX
  Inherits System.Web.UI.Page

#Region "Private Functions & Methods"


#Region "Update Rates"
  '''-----------------------------------------------------------------------
  '''* Purpose 	: Updates rates for the records on currently selected page on the grid. ..only by selecting the checkbox on that particular record
  '''************************************************************************
  Private Sub fp_UpdateRates()
    Dim sConfirmationMsg As String
    Dim vEmpID As String
    Dim dCostRate As Decimal
    Dim dBillRate As Decimal
    Dim sCurr As String
    Dim objdaTemp As OleDb.OleDbDataAdapter
    Dim objcbTemp As OleDb.OleDbCommandBuilder
    Dim objdsTemp As DataSet
    Dim rowTemp As DataRow()
    Dim sSQLstring As String
    Dim iRecordCount As Integer
    Dim iIndex As Integer
    Dim iTimeDiff As Integer

    Dim arrVendorBills As ArrayList
    Dim arrSubVendorBills As ArrayList
    Dim sMessage As String
    Dim iAdjustDateOlder As Integer
    Dim iAdjustDateGreater As Integer

    Try
      ' The Basic edition stops here, before any query runs or any row is touched.
      If Session("gs_ProdFlavor") = "BAS" Then
        sMessage = "Update Rates feature is only available in <b> Pro and Enterprise </b> version." & _
                "For more information, please contact sales@company.example."
        Alert.Show(sMessage, "alert", False, "MID", "Information")
        Exit Sub
      End If

      sMessage = ""
      iRecordCount = 0

      objdsTemp = New DataSet
      sSQLstring = "Select TimeEntry.* from TimeEntry "
      If CBool(Session("gi_TEAllow_RUD_ProjMgrOnly")) Then ' Update,Delete by Proj Mgr
        sSQLstring = sSQLstring & "INNER JOIN Project ON TimeEntry.ProjectID=Project.ProjectID "
      End If


      ' The optional join has to come before the session WHERE text. Only TimeEntry columns are
      ' selected, so the join only narrows the rows, and the command builder can still derive the
      ' UPDATE used after the loop.
      sSQLstring += Session("TCSV_Where") & Session("gs_EmpFilter") & Session("gs_ProjManagerFilter") & Session("TCSV_OrderBy") & ";"

      objdaTemp = New OleDb.OleDbDataAdapter(sSQLstring, CType(Session("cnGlobal"), OleDb.OleDbConnection))
      objcbTemp = New OleDb.OleDbCommandBuilder(objdaTemp)

      Dim iPageIndex As Int32
      iPageIndex = 0
      If Me.gridTE.CurrentPageIndex = 0 Then
        iPageIndex = 0
      Else
        iPageIndex = Me.gridTE.CurrentPageIndex
      End If

      ' The whole filtered set is loaded, not only the visible page, and each checked grid line is
      ' looked up in it.
      objdaTemp.Fill(objdsTemp, "dataTE")

      iIndex = -1
      arrSubVendorBills = New ArrayList()
      arrVendorBills = New ArrayList()

      For iIndex = 0 To gridTE.Items.Count - 1
        ' check if that specific checkbox is selected
        If CType(CType(gridTE.Items(iIndex).FindControl("chkSelected"), CheckBox), CheckBox).Checked Then
          ' When no row matches, Select returns an empty array. That line is then neither counted
          ' nor changed.
          rowTemp = objdsTemp.Tables("dataTE").Select("TEID='" & gridTE.Items(iIndex).Cells(2).Text & "'")
          If rowTemp.Length > 0 Then
            iRecordCount = iRecordCount + 1

            ' The result is today minus the entry date in days, so past entries are positive. For
            ' example, an entry from three days ago gives 3, and one dated two days ahead gives
            ' -2.
            iTimeDiff = DateDiff(DateInterval.Day, CDate(gridTE.Items(iIndex).Cells(3).Text), CDate(Now.ToShortDateString), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)

            ' Check adjustdate limit
            If Session("giTEAdjustDateBeyondSystemSettings") = False Then
              iAdjustDateOlder = CInt(Session("DATE_ENT_OLDER"))
              iAdjustDateGreater = CInt(Session("DATE_ENT_GREATER"))
              ' An entry dated today always passes. With DATE_ENT_OLDER = 2, a value of 3 is
              ' skipped. With DATE_ENT_GREATER = 1, a value of -2 becomes 2 and is skipped.
              Select Case iTimeDiff
                Case 0          'No checking
                Case Is > 0     'Entry is OLDER
                  If iTimeDiff > iAdjustDateOlder Then
                    ' If the zero number of days are allowed, then allow to enter on the given day.
                    sMessage = "Your security settings restrict you from recording a time entry "
                    ' Each restriction overwrites sMessage, so only the most recent reason
                    ' survives to the end of the loop.
                    sMessage &= "that is more than " & iAdjustDateOlder & " days old."
                    Continue For
                  End If
                Case Is < 0     'Entry is for GREATER IN FUTURE
                  If iTimeDiff * -1 > iAdjustDateGreater Then
                    ' If the zero number of days are allowed, then allow to enter on the given day.
                    sMessage = "Your security settings restrict you from recording a time entry "
                    sMessage &= "that is more than " & iAdjustDateGreater & " days in advance."
                    Continue For
                  End If
              End Select
            End If

            'Security checking - 1.Self edit check & 2.To something edit check & 3.Permission check
            If Me.ViewState("DCAA_Compliant") = True Or Session("giTE_SelfEditingOnly") = True Then '1.self edit check
              ' Under DCAA or self-editing-only mode, only rows owned by the logged-in user go
              ' further.
              vEmpID = rowTemp(0)("EmployeeID")
              If Session("gs_userID").ToString.Trim = vEmpID Then ' Employee ID is logged user id...so allow the user to update
              Else
                Continue For
              End If
            End If

            '2. Time entered in closing date is not allowed
            If Session("gs_ClosingDate").ToString.Trim <> "" Then
              ' A blank closing date turns this check off. Otherwise, entries dated on or before
              ' the closing date are locked.
              If CDate(rowTemp(0).Item("TEDate")).Date <= CDate(Session("gs_ClosingDate")) Then ' Closing date
                ' do not update
                Continue For
              End If
            End If
            '3. Update permission check
            If Session("giTEAllowUpdate") = False Or mdlGProc.gf_GetSingleSecuritySetting(8, 15) = False Then
              ' The session flag and security setting 8,15 must both allow updates.
              Continue For
            End If

            '4. Check TE Approval status
            If Session("giAllowEditSubmittedTE") = False Then
              ' Appending "" turns DBNull into an empty string, so rows with no status pass this
              ' check.
              If rowTemp(0).Item("ApprovalStatus") & "" = "1" OrElse rowTemp(0).Item("ApprovalStatus") & "" = "3" Then
                ' Submitted or resubmitted TE (pending approval) then do not allow the TE to be edited
                Continue For
              End If
            End If

            '5. Check Posted/Billed TE permission
            '   Posted TE Edit check
            If rowTemp(0).Item("TEPosted") = -1 And Session("gi_TEAllowPostedEdit") = 0 Then
              ' Entries with TEPosted = -1 are skipped unless posted edits are allowed.
              Continue For
            End If
            '   Billed/Partial billed TE edit check
            If (rowTemp(0).Item("TEBillStatus") & "" = "P" Or rowTemp(0).Item("TEBillStatus") & "" = "B") _
            And Session("gi_TEAllowBilledEdit") = 0 Then
              ' Partially billed ("P") and billed ("B") entries need the billed-edit permission.
              Continue For
            End If

            '6. Dcaa compliance
            If (Me.ViewState("DCAA_Compliant") = True AndAlso Session("gs_userID").ToString.Trim <> rowTemp(0).Item("EmployeeID") & "") _
            Or (Session("giTE_SelfEditingOnly") = True AndAlso Session("gs_userID").ToString.Trim <> rowTemp(0).Item("EmployeeID") & "") Then
              Continue For
            End If

            ' BeginEdit and EndEdit group all the field changes, so the row is marked Modified
            ' once and picked up by the update after the loop.
            rowTemp(0).BeginEdit()
            '	Update Cost Rate
            Dim blnOvertime As Boolean
            ' A TEOT value of -1 selects overtime rates.
            If rowTemp(0).Item("TEOT") = -1 Then
              blnOvertime = True
            Else
              blnOvertime = False
            End If

            Dim vEmployeeID As String = CStr(rowTemp(0).Item("EmployeeID"))
            Dim vActivityID As String = CStr(rowTemp(0).Item("ActivityID"))
            Dim vProjectID As String = CStr(rowTemp(0).Item("ProjectID"))
            Dim blnIsOT As Boolean = blnOvertime
            Dim vCostRateTableId As String = ""
            Dim vCostRateLevel As String = ""
            Dim vCostRateOvtTableId As String = ""
            Dim dCostRateMultiplier As Double = 0
            ' These values are passed into the rate lookup. Here, dBillRate and dCostRate get
            ' their values only through that call, and only those two are written back.
            Dim dCostRateOvrrd As Double = -9999
            Dim dCostRateOvrrdOvt As Double = -9999
            Dim dCostRateMultiplierOvrrd As Double = -9999

            mdlGProc.gp_GetCorrectRates(vEmployeeID, vActivityID, vProjectID, blnIsOT, dBillRate, dCostRate, sCurr, vCostRateTableId, vCostRateLevel, vCostRateOvtTableId, dCostRateMultiplier, dCostRateOvrrd, dCostRateOvrrdOvt, dCostRateMultiplierOvrrd)

            '   Do not modify the rate on the Payroll Processing TE 
            If Session("gs_userID").ToString.Trim.ToUpper = "SUPERVISOR" And Not IsDBNull(rowTemp(0).Item("TransactionID")) Then
            Else
              ' Every row gets the new bill rate except a SUPERVISOR's rows that carry a
              ' TransactionID.
              rowTemp(0).Item("TEBillRate") = dBillRate
            End If

            ' 2. CC TE allow vendor bill and check the changed rate
            Dim dPrevCostRate As Decimal
            ' The old cost rate is saved so a change can be detected after the conditional update
            ' below.
            dPrevCostRate = rowTemp(0).Item("TECostRate")
            ' The cost rate changes only when setting 8,16 allows it and gf_TEELLinkedToAP, given
            ' the grid's ID cell, reports no link to AP.
            If mdlGProc.gf_GetSingleSecuritySetting(8, 16) Then
              Dim sTempActivityID As String
              Dim sTempVendorBillID As String = ""
              sTempActivityID = gridTE.Items(iIndex).Cells(2).Text
              If gf_TEELLinkedToAP(sTempActivityID, sTempVendorBillID) = False Then
                rowTemp(0).Item("TECostRate") = dCostRate
              End If
            End If

            ' Add the update vendor bill to the list 
            If dPrevCostRate <> rowTemp(0).Item("TECostRate") And rowTemp(0).Item("VendorBillID") IsNot DBNull.Value Then
              ' When Issub is 0, the bill is queued for employee payee posting; any other value
              ' queues it for vendor posting.
              If rowTemp(0).Item("Issub") = 0 Then
                arrSubVendorBills.Add(rowTemp(0).Item("VendorBillID").ToString)
              Else
                arrVendorBills.Add(rowTemp(0).Item("VendorBillID").ToString)
              End If

            End If
            ' The timestamp is stored in UTC, not in server-local time.
            rowTemp(0).Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)

            rowTemp(0).EndEdit()
            ' The entry's date, employee, project, activity and hours are joined with colons into
            ' one log detail string.
            Call WriteToEventLogFile(System.Web.HttpContext.Current.Session("gs_UserID").ToString(), "Time Entry", "Modify", "Rates Updated " & rowTemp(0).Item("TEDate") & ":" & rowTemp(0).Item("EmployeeID") & ":" & rowTemp(0).Item("ProjectID") & ":" & rowTemp(0).Item("ActivityID") & ":" & rowTemp(0).Item("TEHours"))

          End If
        End If
      Next

      ' Only rows in the ModifiedCurrent state are passed, so untouched rows never reach the
      ' database.
      If objdsTemp.HasChanges(DataRowState.Modified) Then
        objdaTemp.Update(objdsTemp.Tables("dataTE").Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent))
      End If

      ' Bills are posted only after the time entry update has run. A bill ID that was queued by
      ' several changed entries is posted once per entry.
      For iIndex = 0 To arrSubVendorBills.Count - 1
        mdlAP.gp_InsertVBIntoAPTables(arrSubVendorBills(iIndex), mdlAP.PayeeType.EMPLOYEE, Nothing)
      Next

      For iIndex = 0 To arrVendorBills.Count - 1
        mdlAP.gp_InsertVBIntoAPTables(arrVendorBills(iIndex), mdlAP.PayeeType.VENDOR, Nothing)
      Next

      rowTemp = Nothing

      ' iRecordCount counts matched rows before any checks. So the restriction text appears only
      ' when exactly one checked row was found, and with several rows the success message shows
      ' even if some were skipped.
      If iRecordCount = 1 AndAlso sMessage <> "" Then
        Me.Page.ClientScript.RegisterStartupScript(GetType(TC1_AJAX), "Alert1Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Me.Page.Title & "','" & sMessage & "') </script>")

        Exit Sub
      End If
      sConfirmationMsg = "Data updated successfully"

      ' This confirmation also appears when every row was skipped and nothing was saved.
      Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('" & sConfirmationMsg & "','MID'); </script>")

    Catch ex As Exception
      ' An exception ends the whole run, so no confirmation is shown. Any changes made before the
      ' failure stay in effect.
      Call gp_LogExceptionHandler(ex, False, "")
    End Try

  End Sub
#End Region
#End Region

End Class
