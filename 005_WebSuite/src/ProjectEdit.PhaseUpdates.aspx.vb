Imports System.Data.OleDb
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Web

Partial Public Class Project_ProjectEdit
    Inherits BasePage

    ''' <summary>
    ''' Sets this project's contract amount to a percentage of a base amount, splits it into labor
    ''' and expense, and then, when the hidden flag is set, repeats the same for each child phase.
    ''' Example: base 20000 and percent 25 give 5000 for this project. A zero or negative result
    ''' skips every step, including the phases below.
    ''' </summary>
    Private Sub fp_ChangeContAmtForPhases(ByVal strProject As String, ByVal strContractAmountParent As String, ByVal percent As Integer)
        Dim strSQL, strOldLaborAmt, strLaborAmt As String
        Dim rstTemp As DataTable
        Dim da As OleDbDataAdapter
        Dim i As Integer
        Dim decContractAmount, decPercent As Decimal

        strSQL = ""
        ' CDec throws on text that is not a number, and nothing in this method catches that error.
        decContractAmount = CDec(strContractAmountParent)
        ' Multiplying before dividing keeps the fraction in Decimal. Example: 1234.50 at 33 gives
        ' 407.385.
        decPercent = decContractAmount * percent / 100

        If decPercent > 0 Then
            strSQL = "Update Project set ProjectConAmt = " & mdlGProc.gf_CleanNumber(decPercent) & " where ProjectID = '" & Replace(strProject, "'", "''") & "'"
            mdlGDataAccess.gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)

            ' A failure while splitting labor and expense is ignored, and the phase pass below
            ' still runs.
            Try
                strSQL = "SELECT ContractExpAmount FROM Project WHERE ProjectID = '" & Replace(strProject, "'", "''") & "';"
                strOldLaborAmt = mdlGDataAccess.gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDbConnection))
                ' A blank expense amount counts as zero, so labor gets the whole amount. Example:
                ' 5000 with expenses 1200 gives labor 3800, and with a blank value labor is 5000.
                If strOldLaborAmt = "" Then strOldLaborAmt = "0"
                strLaborAmt = decPercent - CDec(strOldLaborAmt)
                strSQL = "UPDATE Project SET ContractLaborAmount = " & mdlGProc.gf_CleanNumber(CDec(strLaborAmt)) & ","
                ' ContractExpAmount is written back with the value just read, so only the labor
                ' part changes.
                strSQL = strSQL & "ContractExpAmount = " & mdlGProc.gf_CleanNumber(CDec(strOldLaborAmt)) & " "
                strSQL = strSQL & "WHERE ProjectID = '" & Replace(strProject, "'", "''") & "';"
                mdlGDataAccess.gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)

            Catch ex As Exception
            End Try

            ' Only the exact string "True" cascades the change to phases. The same hidden value is
            ' checked again at every level of the recursion.
            If hdnContAmtChangeForPhases.Value = "True" Then

                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    ' Only children that have a PhasePercent are recalculated. Children with a
                    ' null PhasePercent keep their amounts.
                    strSQL = "SELECT * FROM Project where ParentProjectID = '" & Replace(strProject, "'", "''") & "' and PhasePercent IS NOT NULL"
                Else
                    strSQL = "SELECT * FROM Project where ParentProjectID = '" & Replace(strProject, "'", "''") & "' and PhasePercent IS NOT NULL"

                End If

                rstTemp = New DataTable()
                da = New OleDbDataAdapter(strSQL, CType(Session("cnGlobal"), OleDbConnection))

                Try
                    da.Fill(rstTemp)

                    If rstTemp.Rows.Count > 0 Then
                        For i = 0 To rstTemp.Rows.Count - 1
                            ' Each child gets the same base amount this call received, not this
                            ' project's computed share. Example: base 20000, a child at 25% gets
                            ' 5000, and its child at 10% gets 2000. CInt rounds a fractional
                            ' PhasePercent.
                            fp_ChangeContAmtForPhases(CStr(rstTemp.Rows(i)("ProjectID")), CStr(decContractAmount), CInt(rstTemp.Rows(i)("PhasePercent")))
                        Next
                    End If
                Catch ex As Exception
                Finally
                    ' Runs even when the fill or a nested call fails. Each recursive call fills
                    ' and disposes its own table and adapter.
                    da.Dispose()
                    rstTemp.Dispose()
                End Try
            End If

        End If

    End Sub
    ''' <summary>
    ''' pHierarchyData goes into the IN list exactly as given, so the caller must pass quoted,
    ''' comma-separated IDs such as 'P1','P2'. Any error from the update is ignored.
    ''' </summary>
    Private Sub fp_UpdatetProjectPhasesCustInvNo(ByVal pHierarchyData As String)
        Dim strSQL As String

        strSQL = "UPDATE Project SET "
        ' CInt(True) is -1 and CInt(False) is 0, which is the flag convention the Project table
        ' uses here.
        strSQL = strSQL & "UseCustomInvNum = " & CInt(chkCustInvoiceNo.Checked) & ","
        strSQL = strSQL & mdlGProc.gf_AppendSQLUpdateString("InvNum", txtLastInvNo.Text, "String", "JET") & ","
        strSQL = strSQL & mdlGProc.gf_AppendSQLUpdateString("InvPrefix", txtLastInvNoPrefix.Text, "String", "JET") & ","
        strSQL = strSQL & mdlGProc.gf_AppendSQLUpdateString("InvPostFix", txtLastInvNoSuffix.Text, "String", "JET") & ""
        strSQL = strSQL & " WHERE ProjectID IN (" & pHierarchyData & ");"

        Try
            mdlGDataAccess.gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), strSQL)
        Catch ex As Exception
        Finally

        End Try

    End Sub
    ''' <summary>
    ''' There is no Try here, so a failed update raises to the caller. pHierarchyData must have the
    ''' same quoted-list form as for the invoice-number update.
    ''' </summary>
    Private Sub fp_UpdatetProjectPhasesStatus(ByVal pHierarchyData As String)
        Dim strSQL As String

        strSQL = "UPDATE Project SET "
        strSQL = strSQL & "ProjectStatus = '" & Replace(cmbStatus.SelectedValue, "'", "''") & "'"
        strSQL = strSQL & " WHERE ProjectID IN (" & pHierarchyData & ");"
        mdlGDataAccess.gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), strSQL)
    End Sub
    ''' <summary>
    ''' Inserts one ProjectJournal row that describes what changed since the last save. It then
    ''' resets the hidden tracking fields, so the next save compares against the values saved now.
    ''' The VALUES parts are appended in the same order as the column list, so a new column must be
    ''' added in both places.
    ''' </summary>
    Private Sub fp_InsertProjectJournalEntery()
        Dim strSQL As String = String.Empty
        Dim strGUID As String
        Dim gidGUIID As Guid
        Dim strCurContractAmount, strPrevContractAmount As String
        Dim decocopyAm As Decimal

        gidGUIID = Guid.NewGuid()
        strGUID = gidGUIID.ToString()


        strSQL = "INSERT INTO ProjectJournal(JournalID,ProjectID,JDate,EmployeeID,Notes,Status,JType,"
        strSQL += "LinkID,LastUpdated) VALUES("
        ' JET takes a braced guid literal; other providers take a quoted string.
        If UCase(Session("gs_DataProvider")) = "JET" Then
            strSQL += " {guid {" & strGUID & "}},"
        Else
            strSQL += " '{" & strGUID & "}',"
        End If
        strSQL += "'" & Replace(Session("ProjectID").ToString.Trim, "'", "''") & "',"
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            ' The local clock is converted to UTC. SQL takes a quoted date, and other providers
            ' take a #-delimited one.
            strSQL += "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "',"
        Else
            strSQL += "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "#,"
        End If
        strSQL += "'" & Replace(Session("gs_UserID").ToString, "'", "''") & "',"


        Dim strComment, strNewProjDueDate As String

        strComment = ""
        strNewProjDueDate = ""

        ' The second note uses the absolute difference, so it does not say which way the amount
        ' moved. Example: 1250 to 1000 reports a change of 250.
        If hdnContractAmountChanged.Value = "True" Then
            ' The previous amount must be numeric text, or CDec throws before any row is written.
            strPrevContractAmount = FormatCurrency(CDec(hdnPrevContractAmtValue.Value), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            strCurContractAmount = FormatCurrency(CDec(txtContractAmt.Text.Trim), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            strComment = "Contract Amount Modified from " & strPrevContractAmount & " to " & strCurContractAmount & vbNewLine
            decocopyAm = System.Math.Abs(CDec(hdnPrevContractAmtValue.Value) - CDec(txtContractAmt.Text.Trim))
            strComment += Session("gs_Project_CusLabels_0") + " contract amount has been increased/decreased from " & strPrevContractAmount & " to " & strCurContractAmount & " by " & FormatCurrency(decocopyAm, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))) & vbNewLine
            ' The flag is cleared so the next save does not log the same change again.
            hdnContractAmountChanged.Value = "False"
        End If

        If hdnContractTypeChanged.Value = "True" Then
            strComment = strComment & "Contract Type Modified from " & hdnPrevContractType.Value & " to " & cmbContractType.SelectedValue.Trim & vbNewLine
            hdnContractTypeChanged.Value = "False"
        End If

        If hdnProjectStatusChanged.Value = "True" Then
            strComment = strComment & "Project Status Modified from " & hdnPrevProjectStatus.Value & " to " & cmbStatus.SelectedValue.Trim & vbNewLine
            hdnProjectStatusChanged.Value = "False"
        End If


        Dim strtemp, strPrevValues As String
        Dim strFieldArray(), strPrevArray() As String


        strtemp = hdnProjectChangeTrackFields.Value
        ' Chr(254) separates both lists. The previous values are read by fixed position: 0 client,
        ' 1 manager, 2 PO, 3 service schedule, 4 expense schedule, 5 term, 6 due date. They are
        ' not read by a field's place in the field list, so the values string must have enough
        ' parts for each tracked field, or the index throws.
        strFieldArray = strtemp.Split(Chr(254))

        strPrevValues = hdnProjectChangeTrackPrevValues.Value
        strPrevArray = strPrevValues.Split(Chr(254))

        If Array.IndexOf(strFieldArray, "Client") > -1 Then
            ' The untrimmed text is compared, but the trimmed text is logged, so a change that is
            ' only spaces still writes a line.
            If strPrevArray(0) <> txtClientAjax.Text Then strComment = strComment & "Project Client Changed from " & strPrevArray(0) & " to " & txtClientAjax.Text.Trim & vbNewLine
        End If
        If Array.IndexOf(strFieldArray, "ProjectManager") > -1 Then
            If strPrevArray(1) <> txtMangr.Text Then strComment = strComment & "Project Manager Changed from " & strPrevArray(1) & " to " & txtMangr.Text.Trim & vbNewLine
        End If
        If Array.IndexOf(strFieldArray, "PONumber") > -1 Then
            If strPrevArray(2) <> txtPONumber.Text Then strComment = strComment & "Purchase Order Number Modified from " & strPrevArray(2) & " to " & txtPONumber.Text.Trim & vbNewLine
        End If
        If Array.IndexOf(strFieldArray, "SFS") > -1 Then
            If strPrevArray(3) <> cmbFS2.SelectedValue Then strComment = strComment & "Service Fee Schedule Modified from " & strPrevArray(3) & " to " & cmbFS2.SelectedValue.Trim & vbNewLine
        End If
        If Array.IndexOf(strFieldArray, "EFS") > -1 Then
            If strPrevArray(4) <> cmbFSExp2.SelectedValue Then strComment = strComment & "Expense Fee Schedule Modified from " & strPrevArray(4) & " to " & cmbFSExp2.SelectedValue.Trim & vbNewLine
        End If
        If Array.IndexOf(strFieldArray, "Term") > -1 Then
            If strPrevArray(5) <> ddProjectTerm.SelectedValue Then strComment = strComment & "Payment Term Modified from " & strPrevArray(5) & " to " & ddProjectTerm.SelectedValue.Trim & vbNewLine
        End If
        ' A blank due date is compared as today's date. CStr formats both dates in the current
        ' culture, so the stored previous value must use the same format to match.
        If txtProjDueDate.Text <> "" Then
            strNewProjDueDate = CStr(CDate(txtProjDueDate.Text))
        Else
            strNewProjDueDate = CStr(Today())
        End If
        If Array.IndexOf(strFieldArray, "ProjectDueDate") > -1 Then
            If strPrevArray(6) <> strNewProjDueDate Then
                ' "MM/DD/YYYY" marks that there was no earlier date, so the line omits the "from"
                ' part. Unlike the other notes, this line has no trailing newline.
                If strPrevArray(6) = "MM/DD/YYYY" Then
                    strComment = strComment & "Project Due Date has been Changed to " & strNewProjDueDate
                Else
                    strComment = strComment & "Project Due Date has been Changed  from " & strPrevArray(6) & " to " & strNewProjDueDate
                End If
            End If
        End If

        ' "False" matches none of the tracked names, so no field is compared again until the page
        ' fills this in.
        hdnProjectChangeTrackFields.Value = "False"
        hdnProjectChangeTrackPrevValues.Value = ""

        hdnPrevContractType.Value = ""
        ' The current choices become the baseline for the next change check.
        hdnPrevContractType.Value = cmbContractType.SelectedValue.Trim
        hdnPrevProjectStatus.Value = ""
        hdnPrevProjectStatus.Value = cmbStatus.SelectedValue.Trim

        ' The row is inserted even when the comment is empty, because nothing above stops it.
        strSQL += "'" & Replace(strComment, "'", "''") & "',"
        strSQL += CInt(True) & ","          'Status
        strSQL += CInt(4) & ","             'JType - Project
        ' LinkID is written as the quoted text '0'.
        strSQL += "'" & CInt(0) & "',"      'LinkID

        If UCase(Session("gs_DataProvider")) = "SQL" Then
            strSQL += "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "')"
        Else
            strSQL += "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "#)"
        End If

        mdlGDataAccess.gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)

        WriteToEventLogFile(Session("gs_UserID").ToString, "Project Notes", "New", Session("ProjectID").ToString.Trim)
    End Sub
    ''' <summary>
    ''' True marks only non-billable entries whose activity is billable as billable. False clears
    ''' every billable entry of the project, whatever its activity. -1 and 0 are the billable and
    ''' non-billable values.
    ''' </summary>
    Private Sub fp_MarkTEBillableStatus(ByVal blnBillable As Boolean)
        Dim strSQL As String = String.Empty

        If blnBillable Then     'Set TEs to Billable
            strSQL = "UPDATE TimeEntry SET TEBill = -1 WHERE ((ProjectID = '" & Replace(CStr(Session("ProjectID")), "'", "''")
            strSQL += "') AND (TEBill = 0) "
            strSQL += " AND (ActivityID IN (SELECT ActivityID FROM "
            strSQL += "Activity WHERE ActivityBillable = -1)));"

        ElseIf Not blnBillable Then 'Set TEs to Non-Billable
            strSQL = "UPDATE TimeEntry SET TEBill = 0 WHERE ((ProjectID = '" & Replace(CStr(Session("ProjectID")), "'", "''")
            strSQL += "') AND (TEBill = -1));"
        End If
        mdlGDataAccess.gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)
    End Sub
    ''' <summary>
    ''' Copies the client ID from the text box to the project's transactions, to both client columns
    ''' of the project, and to the payments linked through those transactions. The payment update
    ''' finds its rows by project through TransactionTable, so it does not depend on the earlier
    ''' ClientID change. An exception skips the statements that follow it.
    ''' </summary>
    Private Sub fp_UpdatedClientID()
        Dim strSQL As String

        'Update transactions
        strSQL = "UPDATE TransactionTable SET TransactionTable.ClientID = '" & Replace(txtClientAjax.Text, "'", "''") & "' "
        strSQL += "WHERE TransactionTable.ProjectID = '" & Replace(CStr(Session("ProjectID")), "'", "''") & "';"
        mdlGDataAccess.gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)

        'Update project
        strSQL = "UPDATE Project SET Project.CliConID = '" & Replace(txtClientAjax.Text, "'", "''") & "',Project.ClientID='" & Replace(txtClientAjax.Text, "'", "''") & "' "
        strSQL += "WHERE Project.ProjectID = '" & Replace(CStr(Session("ProjectID")), "'", "''") & "';"
        mdlGDataAccess.gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)

        'Update payments
        strSQL = "UPDATE Payment SET Payment.ClientID = '" & Replace(txtClientAjax.Text, "'", "''") & "' "
        strSQL += "WHERE Payment.PayID IN "
        strSQL += "(SELECT TransactionTable.PayID FROM TransactionTable WHERE "
        strSQL += "TransactionTable.ProjectID = '" & Replace(CStr(Session("ProjectID")), "'", "''") & "');"
        mdlGDataAccess.gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)

    End Sub

    ''' <summary>
    ''' Does the same for a list of phases, but leaves the Project rows unchanged. pHierarchyData
    ''' must be a ready quoted, comma-separated ID list, since it is inserted as is.
    ''' </summary>
    Private Sub fp_UpdateClientIDPhases(ByVal pHierarchyData As String)
        Dim strSQL As String

        'Update transactions
        strSQL = "UPDATE TransactionTable SET TransactionTable.ClientID = '" & Replace(txtClientAjax.Text, "'", "''") & "' "
        strSQL += "WHERE TransactionTable.ProjectID  IN (" & pHierarchyData & ");"
        mdlGDataAccess.gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)


        'Update payments
        strSQL = "UPDATE Payment SET Payment.ClientID = '" & Replace(txtClientAjax.Text, "'", "''") & "' "
        strSQL += "WHERE Payment.PayID IN "
        strSQL += "(SELECT TransactionTable.PayID FROM TransactionTable WHERE "
        strSQL += "TransactionTable.ProjectID  IN (" & pHierarchyData & "));"
        mdlGDataAccess.gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)

    End Sub

End Class
