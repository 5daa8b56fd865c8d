' Code-behind for the reviewer grid page. It approves or unapproves checked time and expense rows
' after testing each row's date against day limits held in session. It also sends the checked row
' IDs to the submit form through session. Its filter and display choices are saved for each user
' as one comma-separated setting and read back later. fp_SubmitAll calls fp_SaveDisplaySettings
' before redirecting, and fp_GetLastUserInfo parses the exact field layout that
' fp_SaveDisplaySettings writes, so the two must change together.
Option Strict Off
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class Reviewer
    Inherits BasePage

    'PURPOSE: Appreove or Unapprove the Selected_approve TE
    'PARAM: Operation  = true for APPROVE ,False for Disapprove
    Private Sub fp_ApproveUnApproveTEEL(Optional ByVal pOperationType As Boolean = True)
        ' Any exception stops the loop at the current row and is logged, but the grid refresh
        ' after End Try still runs, so rows approved before the failure appear updated.
        Try
            Dim lobjChk As CheckBox
            Dim lstrEmpID As String
            Dim lstrReferenceNbr As String
            Dim lstrTEELAppStatus As String
            Dim lstrApprType As String
            Dim lstrID As String
            Dim DateWorked1 As Integer
            Dim ldi_DaysOld As Integer
            Dim ldi_DaysinAdvance As Integer
            Dim EntryDates As String
            Dim ldi_DaysOldExpense As Integer
            Dim ldi_DaysinAdvanceExpense As Integer
            ' Only checked rows are handled. The checkbox is expected as the second control of the
            ' first cell; a different control there throws on the cast and ends the loop through
            ' the Catch.
            For Each SelectedItem As Object In grdReviewer.Items
                lobjChk = SelectedItem.Cells(0).Controls(1)
                If lobjChk.Checked = True Then
                    lstrApprType = CType(SelectedItem.FindControl("LBLType"), Label).Text.Trim
                    lstrReferenceNbr = SelectedItem.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "InvNum")).Text
                    lstrTEELAppStatus = SelectedItem.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "ApprovalStatus")).Text
                    lstrEmpID = SelectedItem.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "EmployeeID")).Text
                    lstrID = SelectedItem.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "ID")).Text
                    EntryDates = ""
                    'Restrict entering record that is before or over certain number of days which was set in Security Settings.
                    DateWorked1 = DateDiff(DateInterval.Day, CDate(SelectedItem.Cells(1).Text), CDate(Now.ToShortDateString))
                    ' Expense rows are date-checked only when the expense adjust flag in session
                    ' is False, and Time rows only when their own flag is False. Both branches
                    ' read the same DATE_ENT_OLDER and DATE_ENT_GREATER limits; rows of any other
                    ' type skip the check.
                    If Session("giELAllowAdjustDate") = False And SelectedItem.Cells(15).Controls(3).Text = "Expense" Then
                        ldi_DaysOldExpense = Session("DATE_ENT_OLDER")
                        ldi_DaysinAdvanceExpense = Session("DATE_ENT_GREATER")
                        ' Today (0) is always allowed. With a limit of 30, a row 30 days old
                        ' passes but 31 is rejected. For future dates, with a limit of 5, a row 5
                        ' days ahead passes and 6 days ahead fails because 6 > 5.
                        Select Case DateWorked1
                            Case 0
                            Case Is > 0
                                If DateWorked1 <= ldi_DaysOldExpense Then
                                Else
                                    EntryDates = "Your security settings restrict you from recording a time entry "
                                    EntryDates = EntryDates & "that is more than " & ldi_DaysOldExpense & " days old."
                                    ' Every rejected row registers the same type and key, and
                                    ' ClientScript keeps only the first registration of a key, so
                                    ' one alert shows even when several rows are rejected.
                                    Page.ClientScript.RegisterClientScriptBlock(GetType(Reviewer), "Date Restriction", "<script language=Javascript> alert('" & EntryDates & "'); </script>")
                                    ' Skips approval for this row only; later checked rows are
                                    ' still processed.
                                    Continue For
                                End If
                            Case Is < 0
                                If (0 - DateWorked1) > ldi_DaysinAdvanceExpense Then
                                    EntryDates = "Your security settings restrict you from recording a time entry "
                                    EntryDates = EntryDates & "that is more than " & ldi_DaysinAdvanceExpense & " days in advance."
                                    Page.ClientScript.RegisterClientScriptBlock(GetType(Reviewer), "Date Restriction", "<script language=Javascript> alert('" & EntryDates & "'); </script>")
                                    Continue For
                                Else
                                End If
                        End Select
                    Else
                        If Session("giTEAdjustDateBeyondSystemSettings") = False And SelectedItem.Cells(15).Controls(3).Text = "Time" Then
                            ldi_DaysOld = Session("DATE_ENT_OLDER")
                            ldi_DaysinAdvance = Session("DATE_ENT_GREATER")
                            Select Case DateWorked1
                                Case 0
                                Case Is > 0
                                    If DateWorked1 <= ldi_DaysOld Then
                                    Else
                                        EntryDates = "Your security settings restrict you from recording a time entry "
                                        EntryDates = EntryDates & "that is more than " & ldi_DaysOld & " days old."
                                        Page.ClientScript.RegisterClientScriptBlock(GetType(Reviewer), "Date Restriction", "<script language=Javascript> alert('" & EntryDates & "'); </script>")
                                        Continue For
                                    End If
                                Case Is < 0
                                    ' Negating the difference turns "days in advance" into a
                                    ' positive count to compare with the limit.
                                    If (0 - DateWorked1) > ldi_DaysinAdvance Then
                                        EntryDates = "Your security settings restrict you from recording a time entry "
                                        EntryDates = EntryDates & "that is more than " & ldi_DaysinAdvance & " days in advance."
                                        Page.ClientScript.RegisterClientScriptBlock(GetType(Reviewer), "Date Restriction", "<script language=Javascript> alert('" & EntryDates & "'); </script>")
                                        Continue For
                                    Else

                                    End If
                            End Select
                        End If
                    End If
                    ' Reached only by rows that passed or were exempt from the date limits;
                    ' pOperationType chooses approve (True) or unapprove (False).
                    gp_ApproveUnapproveReviewer(lstrApprType, lstrReferenceNbr, lstrTEELAppStatus, lstrEmpID, lstrID, pOperationType)
                End If
            Next
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        ' Reloads the current grid page so the new approval states are shown.
        Call fp_PopulateTEReviewerGrid(grdReviewer.CurrentPageIndex, True)
    End Sub


    ''' <summary>
    ''' Splits checked row IDs into a Time array and an array for all other types, stores both in
    ''' session, saves the filters and redirects to the submit form.
    ''' </summary>
    Private Sub fp_SubmitAll()
        Dim lobjChk As CheckBox
        Dim lintTERowIndex As Integer = 0
        Dim lintELRowIndex As Integer = 0
        MaintainScrollPositionOnPostBack = False
        If grdReviewer.Items.Count = 0 Then
            Exit Sub
        End If
        ' Clearing these first means a run that finds nothing selected leaves no IDs from an
        ' earlier submit behind.
        Session("SubmitTEIDs") = Nothing
        Session("SubmitFilterOn") = Nothing
        Session("SubmitELIDs") = Nothing

        ' Each array is sized to the full row count, the most that can be checked, and is trimmed
        ' after the loop.
        Dim aryLstrTEID(grdReviewer.Items.Count - 1) As String
        Dim aryLstrELID(grdReviewer.Items.Count - 1) As String

        For Each SelectedItem As DataGridItem In grdReviewer.Items
            lobjChk = SelectedItem.Cells(0).Controls.Item(1)

            If lobjChk.Checked = True Then
                If CType(SelectedItem.FindControl("LBLType"), Label).Text.Trim = "Time" Then
                    aryLstrTEID(lintTERowIndex) = SelectedItem.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "ID")).Text
                    lintTERowIndex = lintTERowIndex + 1
                Else
                    aryLstrELID(lintELRowIndex) = SelectedItem.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "ID")).Text
                    lintELRowIndex = lintELRowIndex + 1
                End If

            End If
        Next
        ' Trims each array to its used length; a count of zero gives ReDim to -1, an empty array.
        ' With five rows, two Time and one Expense checked, the arrays end with lengths 2 and 1.
        ReDim Preserve aryLstrTEID(lintTERowIndex - 1)
        ReDim Preserve aryLstrELID(lintELRowIndex - 1)
        ' Only when both arrays are empty is the user alerted and the redirect skipped.
        If aryLstrTEID.Length < 1 And aryLstrELID.Length < 1 Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(Reviewer), "Alert Message", "<script language=Javascript> alert('None of the time or expense records have been selected.'); </script>")
            Exit Sub
        End If

        Session.Add("SubmitTEIDs", aryLstrTEID)
        Session.Add("SubmitELIDs", aryLstrELID)
        Session.Add("SubmitFilterOn", True)
        Session.Add("TEReviewer", True)
        Session.Add("AJAX", False) ' the time card's submit flags, which the submit form reads first
        Session.Add("FROM_TCSV", False)
        MaintainScrollPositionOnPostBack = False
        ' Saving here lets fp_GetLastUserInfo restore the same filters when the user comes back to
        ' this page.
        fp_SaveDisplaySettings()
        ' When the view is not by the project custom label and the employee From and To boxes hold
        ' the same non-empty value, that employee's SubmitTo value is looked up. Single quotes are
        ' doubled so the text stays inside the SQL string literal.
        If cmbViewBy.SelectedValue <> Session("gs_Project_CusLabels_0") And txtFrom.Text.Trim = txtTo.Text.Trim And Not txtFrom.Text.Trim = "" Then
            Session("SubmitTowhome") = gf_ExecuteQueryScalar("SELECT SubmitTo FROM Employee WHERE EmployeeID = '" & txtFrom.Text.Trim.Replace("'", "''") & "';", Session("cnGlobal"))
        End If
        Response.Redirect("SubmitForm.aspx?PSubmit=FrmReveiwer")
    End Sub

    Private Sub fp_GetReviewerSettings()
        ' The current selection is passed as the default when the user has no stored row count.
        ddRows.SelectedIndex = gf_GetSettings(Session("cnGlobal"), "NUMBER_OF_ROWS_REVIEWER", ddRows.SelectedIndex, True, Session("gs_UserID").ToUpper, False)
    End Sub

    ''' <summary>
    ''' Field layout: 0 view-by, 1 and 2 employee range, 3 and 4 dates, 5 empty, 6 to 15 the ten
    ''' check boxes, then six combo slots written only for some views, then period, date-from text
    ''' and date-to text.
    ''' </summary>
    Private Sub fp_SaveDisplaySettings()
        Dim lstrData As String
        Dim lstrUser As String

        ' Errors are swallowed, so an unparsable date leaves the stored setting unchanged. Session
        ' keys assigned before the failing line keep their new values.
        Try
            Session("TERevViewBy") = cmbViewBy.SelectedIndex
            Session("TERevEmpFrom") = txtFrom.Text.Trim
            Session("TERevEmpTo") = txtTo.Text.Trim
            Session("TERevDateFrom") = gf_ConvertDateToString(CDate(txtDateFrom.Text).Day, CDate(txtDateFrom.Text).Month, CDate(txtDateFrom.Text).Year)
            Session("TERevDateTo") = gf_ConvertDateToString(CDate(txtDateTo.Text).Day, CDate(txtDateTo.Text).Month, CDate(txtDateTo.Text).Year)
            lstrUser = Session("gs_UserID").ToUpper
            ' The integer is implicitly converted to text, which Option Strict Off allows.
            lstrData = CInt(Session("TERevViewBy"))
            lstrData += "," & Session("TERevEmpFrom")
            lstrData += "," & Session("TERevEmpTo")
            lstrData += "," & Session("TERevDateFrom")
            lstrData += "," & Session("TERevDateTo")
            ' Writes the empty field at index 5, which the reader skips.
            lstrData += ","
            ' CInt of a Boolean gives -1 for True and 0 for False, and the reader converts these
            ' back.
            lstrData += "," & CInt(chkApprovedOnly.Checked)
            lstrData += "," & CInt(chkUnApprovedOnly.Checked)
            lstrData += "," & CInt(chkSubmittedOnly.Checked)
            lstrData += "," & CInt(chkUnSubmittedOnly.Checked)
            lstrData += "," & CInt(chkBilledOnly.Checked)
            lstrData += "," & CInt(chkUnBilledOnly.Checked)
            lstrData += "," & CInt(Chck_ShowBillableOnly.Checked)
            lstrData += "," & CInt(Chck_ShowNonBillableOnly.Checked)
            lstrData += "," & CInt(Chck_ShowTEntryOnly.Checked)
            lstrData += "," & CInt(Chck_ShowExpenseEntryOnly.Checked)
            ' Views 3 and 10 fill slots 16 and 17, view 4 fills 18 and 19, and view 6 fills 20 and
            ' 21. Any other view writes no slots, so the string has 19 fields instead of 25.
            If cmbViewBy.SelectedIndex = 3 Or cmbViewBy.SelectedIndex = 10 Then
                lstrData += "," & cmbFrom.SelectedIndex
                lstrData += "," & cmbTo.SelectedIndex
                lstrData += "," & -1
                lstrData += "," & -1
                lstrData += "," & -1
                lstrData += "," & -1
            End If
            If cmbViewBy.SelectedIndex = 4 Then
                lstrData += "," & -1
                lstrData += "," & -1
                lstrData += "," & cmbFrom.SelectedIndex
                lstrData += "," & cmbTo.SelectedIndex
                lstrData += "," & -1
                lstrData += "," & -1
            End If
            If cmbViewBy.SelectedIndex = 6 Then
                lstrData += "," & -1
                lstrData += "," & -1
                lstrData += "," & -1
                lstrData += "," & -1
                lstrData += "," & cmbFrom.SelectedIndex
                lstrData += "," & cmbTo.SelectedIndex
            End If

            ' These last three fields are read from the end of the string by fp_GetLastUserInfo,
            ' because the combo block before them may be absent.
            lstrData += "," & cmbPeriod.SelectedIndex
            lstrData += "," & txtDateFrom.Text.Trim
            lstrData += "," & txtDateTo.Text.Trim

            Call gf_WriteSettings(Session("cnGlobal"), "TEREV_Setting", lstrData, True, lstrUser, False)
        Catch ex As Exception
            'Continue
        End Try
    End Sub

    Private Sub fp_GetLastUserInfo()
        ' Any failed conversion or out-of-range index is skipped and the next statement runs, so a
        ' partial or older setting restores as much as it can.
        On Error Resume Next
        Dim larrData() As String
        Dim lstrData As String
        Dim lstrUser As String
        Dim ldt_temp As Date

        lstrUser = UCase(Session("gs_UserID"))
        lstrData = gf_GetSettings(Session("cnGlobal"), "TEREV_Setting", 0, True, lstrUser, False)
        larrData = Split(lstrData, ",")

        ' A stored value with fewer than three fields leaves every control as it was.
        If UBound(larrData) > 1 Then
            Session("TERevViewBy") = larrData(0)
            cmbViewBy.SelectedIndex = Session("TERevViewBy")
            Session("TERevEmpFrom") = larrData(1)
            txtFrom.Text = Session("TERevEmpFrom")
            Session("TERevEmpTo") = larrData(2)
            txtTo.Text = Session("TERevEmpTo")
            Session("TERevDateFrom") = larrData(3)
            ' The stored text is turned into a Date and back into text, so the box shows it in the
            ' current culture's format.
            ldt_temp = Session("TERevDateFrom")
            txtDateFrom.Text = ldt_temp
            Session("TERevDateTo") = larrData(4)
            ldt_temp = Session("TERevDateTo")
            txtDateTo.Text = ldt_temp
            ' The stored "-1" and "0" convert to True and False.
            chkApprovedOnly.Checked = larrData(6)
            chkUnApprovedOnly.Checked = larrData(7)
            chkSubmittedOnly.Checked = larrData(8)
            chkUnSubmittedOnly.Checked = larrData(9)
            chkBilledOnly.Checked = larrData(10)
            chkUnBilledOnly.Checked = larrData(11)
            Chck_ShowBillableOnly.Checked = larrData(12)
            Chck_ShowNonBillableOnly.Checked = larrData(13)
            Chck_ShowTEntryOnly.Checked = larrData(14)
            Chck_ShowExpenseEntryOnly.Checked = larrData(15)
            ' The view-by index was just restored, so the same combo slots that were written for
            ' that view are read back.
            If cmbViewBy.SelectedIndex = 3 Or cmbViewBy.SelectedIndex = 10 Then
                cmbFrom.SelectedIndex = larrData(16)
                cmbTo.SelectedIndex = larrData(17)
            End If
            If cmbViewBy.SelectedIndex = 4 Then
                cmbFrom.SelectedIndex = larrData(18)
                cmbTo.SelectedIndex = larrData(19)
            End If
            If cmbViewBy.SelectedIndex = 6 Then
                cmbFrom.SelectedIndex = larrData(20)
                cmbTo.SelectedIndex = larrData(21)
            End If
            ' Counting from the end gives the period index. With 19 fields it is index 16; with 25
            ' fields it is index 22.
            If larrData.Length - 3 > 0 Then
                cmbPeriod.SelectedIndex = larrData(larrData.Length - 3)
            End If
            If larrData.Length - 2 > 0 Then
                txtDateFrom.Text = larrData(larrData.Length - 2)
            Else
                txtDateFrom.Text = Today
            End If
            If larrData.Length - 1 > 0 Then
                txtDateTo.Text = larrData(larrData.Length - 1)
            Else
                txtDateTo.Text = Today
            End If
            ' If either date text is invalid, the period resets to the first item and the range
            ' becomes the session start date through 1/1/2099.
            If IsDate(txtDateFrom.Text) = False Then
                cmbPeriod.SelectedIndex = 0
                txtDateFrom.Text = CDate(HttpContext.Current.Session("gd_FromDate"))
                txtDateTo.Text = gf_ConvertDateToString("1", "1", "2099")
            End If
            If IsDate(txtDateTo.Text) = False Then
                cmbPeriod.SelectedIndex = 0
                txtDateFrom.Text = CDate(HttpContext.Current.Session("gd_FromDate"))
                txtDateTo.Text = gf_ConvertDateToString("1", "1", "2099")
            End If
        End If
    End Sub

End Class
