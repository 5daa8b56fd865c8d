Imports System.Data.OleDb
Imports System.Data

Partial Public Class br
    Inherits BasePage

#Region " Global Declarations "

    '*************************
    '* Filter Billing information
    '*************************


    Private Sub fp_GetProjSettings(ByVal strFilter As String)

        ' The dataset is created before the Try so the Finally can dispose it whatever fails. The
        ' method loads the pending billing-schedule lines into the fi_/fs_ arrays. It then stamps
        ' the session's BRID on unbilled and payable time and expense entries in the date range.
        ' fp_RetrieveBills selects entries marked 'L' with that BRID and walks these arrays, so
        ' this method has to run first, with the same filter and dates.
        Dim ds As DataSet = New DataSet
        Try

            Dim strDFrom As String
            Dim strDTo As String
            Dim strRetainer As String
            Dim strAmountBased As String
            Dim sSQL As String

            ' If either date box holds text that CDate cannot read, CDate throws here. The outer
            ' Catch logs it, and none of the arrays or UPDATE statements below are touched.
            ' MakeUSDATE gives the date text that is placed inside both the quoted SQL form and
            ' the #...# form used further down.
            strDFrom = MakeUSDATE(CDate(txtDateFrom.Text), False)
            strDTo = MakeUSDATE(CDate(txtDateTo.Text), False)

            ' Selects every detail line whose status is null, 'N' or 'L' for projects matching
            ' strFilter. The lines are ordered by BSDBillNum, so fp_RetrieveBills, which stops at
            ' the first match per project, applies the lowest bill number. strFilter is spliced in
            ' unchanged inside parentheses, so it must be a complete, non-empty SQL condition over
            ' Project or BillingScheduleDetail columns.
            sSQL = "SELECT BillingScheduleDetail.* "
            sSQL = sSQL & " FROM Project INNER JOIN BillingScheduleDetail ON"
            sSQL = sSQL & " Project.ProjectID = BillingScheduleDetail.ProjectID"

            sSQL = sSQL & " WHERE ((BillingScheduleDetail.BSDStatus Is Null) OR"
            sSQL = sSQL & " (BillingScheduleDetail.BSDStatus ='N') OR"
            sSQL = sSQL & " (BillingScheduleDetail.BSDStatus ='L')) AND"

            sSQL = sSQL & " (" & strFilter & ")"
            sSQL = sSQL & " ORDER BY BillingScheduleDetail.BSDBillNum;"

            Dim da As OleDbDataAdapter = Nothing
            Try
                da = New OleDbDataAdapter(sSQL, CType(Session("cnGlobal"), OleDbConnection))
                da.Fill(ds, "BillSched")

            Catch ex As Exception

                ' A failed fill is only logged here. The BillSched table then does not exist, so
                ' reading its row count below throws, and the outer Catch ends the method before
                ' any entry is marked.
                gp_LogExceptionHandler(ex, False, "")
            Finally
                If Not da Is Nothing Then
                    da.Dispose()
                    da = Nothing
                End If
            End Try

            fi_BillSchedCount = 0
            fi_BillSchedCount = ds.Tables("BillSched").Rows.Count

            fs_BillSchedProjects = Nothing
            fs_bsRetainer = Nothing
            fs_BillSchedAmount = Nothing
            fs_BSDCounterReal = Nothing
            fi_BSDInclExp = Nothing
            fi_BSDInclExtra = Nothing
            fs_BSDNotes = Nothing


            ' ReDim to the row count gives each array count + 1 slots. The loop fills indexes 0 to
            ' count - 1, and fp_RetrieveBills stops at fi_BillSchedCount - 1, so the last slot
            ' stays empty. With no rows, every array still has one empty slot.
            ReDim fs_BillSchedProjects(fi_BillSchedCount)
            ReDim fs_bsRetainer(fi_BillSchedCount)
            ReDim fs_BillSchedAmount(fi_BillSchedCount)
            ReDim fs_BSDCounterReal(fi_BillSchedCount)
            ReDim fi_BSDInclExp(fi_BillSchedCount)
            ReDim fi_BSDInclExtra(fi_BillSchedCount)
            ReDim fs_BSDNotes(fi_BillSchedCount)

            ' iX is an Int16, so a result of more than 32,767 rows would overflow the index and
            ' end the method through the outer Catch.
            Dim iX As Int16 = -1


            For iX = 0 To ds.Tables("BillSched").Rows.Count - 1
                With ds.Tables("BillSched")
                    fs_BillSchedProjects(iX) = .Rows(iX).Item("ProjectID")
                    ' A null amount reads as "0". The stored amount is net of retainer: BSDAmount
                    ' 500 with BSDRetainerAppliedAmt 120 stores 380 in fs_BillSchedAmount and 120
                    ' in fs_bsRetainer. fp_RetrieveBills adds the unmet part of the retainer back
                    ' when too little retainer is available.
                    strAmountBased = IIf(.Rows(iX).Item("BSDAmount") & "" = "", "0", .Rows(iX).Item("BSDAmount"))
                    strRetainer = IIf(.Rows(iX).Item("BSDRetainerAppliedAmt") & "" = "", "0", .Rows(iX).Item("BSDRetainerAppliedAmt"))
                    strAmountBased = CDbl(strAmountBased) - CDbl(strRetainer)

                    fs_bsRetainer(iX) = strRetainer
                    fs_BillSchedAmount(iX) = strAmountBased
                    fs_BSDCounterReal(iX) = .Rows(iX).Item("BSDCounter")
                    ' The include flags are copied only when they are not null; otherwise the
                    ' element keeps its ReDim default. fp_RetrieveBills compares each flag with
                    ' True to decide whether expenses or extra-work time are added on top of the
                    ' scheduled amount.
                    If Not IsDBNull(.Rows(iX).Item("BSDInclExp")) Then fi_BSDInclExp(iX) = .Rows(iX).Item("BSDInclExp")
                    If Not IsDBNull(.Rows(iX).Item("BSDInclExtra")) Then fi_BSDInclExtra(iX) = .Rows(iX).Item("BSDInclExtra")
                    ' Notes are carried only when BSShowNotesonInv is true. Otherwise fs_BSDNotes
                    ' stays Nothing, and the row memo set from it in fp_RetrieveBills gets no
                    ' text.
                    If Not IsDBNull(.Rows(iX).Item("BSShowNotesonInv")) Then
                        If CBool(.Rows(iX).Item("BSShowNotesonInv")) = True Then
                            fs_BSDNotes(iX) = .Rows(iX).Item("BSDNotes") & ""
                        End If
                    End If

                End With
            Next iX

            ' Claims unbilled, posted expenses in the date range for this session: ELBilled
            ' becomes 'L' and BRID becomes the session GUID. This happens only where BRID is still
            ' null, so entries that already carry a BRID stay untouched. On SQL the GUID is
            ' written as a quoted, braced string and the dates are quoted; any other provider gets
            ' the {guid {...}} literal and #date# delimiters.
            sSQL = "UPDATE ExpenseLog SET ELBilled = 'L' , BRID = "

            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    sSQL = sSQL & " '{" & Session("BR_SessionGUID").ToString & "}' WHERE (ELDate BETWEEN '" & strDFrom & "' AND '" & strDTo & "')"
                Case Else
                    sSQL = sSQL & " {guid {" & Session("BR_SessionGUID").ToString & "}} WHERE (ELDate BETWEEN #" & strDFrom & "# AND #" & strDTo & "#)"
            End Select
            sSQL = sSQL & " AND ((ElBilled = 'N') OR (ElBilled is Null) OR (ElBilled = '')) AND ((BRID is NULL)) "
            sSQL = sSQL & " AND (ELPosted <> 0) "
            ' The project restriction depends on the view-by choice. For the project label, a
            ' non-empty ls_ProjectFromReminder is spliced in unchanged as an IN list; otherwise
            ' the ID range from the two text boxes is used, with quotes doubled. Any other choice
            ' reuses strFilter through a subquery on Project, and an empty strFilter adds no
            ' project restriction.
            Select Case cmbViewBy.Text
                Case Session("gs_Project_CusLabels_0")
                    If ls_ProjectFromReminder.Trim <> String.Empty Then
                        sSQL = sSQL & "AND (ProjectID IN(" & ls_ProjectFromReminder & "))"
                    Else
                        sSQL = sSQL & "AND (ProjectID BETWEEN '" & txtIDFrom.Text.Trim.Replace("'", "''") & "' AND '" & txtIDTo.Text.Trim.Replace("'", "''") & "') "
                    End If
                Case Else
                    If strFilter <> "" Then sSQL = sSQL & " AND (ProjectID IN( SELECT ProjectID FROM Project Where " & strFilter & "))"

            End Select

            sSQL = sSQL & ";"

            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), sSQL)

            'Update only Payable Expenses

            sSQL = "UPDATE ExpenseLog SET BRID = "

            ' Payable expenses ('P' with no TransactionID) get only the BRID stamp, and their
            ' ELBilled stays 'P'. fp_RetrieveBills sums only ELBilled = 'L', so these entries
            ' carry the session's BRID without entering its expense totals.
            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    sSQL = sSQL & " '" & Session("BR_SessionGUID").ToString & "' WHERE (ELDate BETWEEN '" & strDFrom & "' AND '" & strDTo & "')"
                Case Else
                    sSQL = sSQL & " {guid {" & Session("BR_SessionGUID").ToString & "}} WHERE (ELDate BETWEEN #" & strDFrom & "# AND #" & strDTo & "#)"
            End Select
            sSQL = sSQL & " AND (ElBilled='P' AND TransactionID IS NULL) AND (BRID is NULL) "
            sSQL = sSQL & " AND (ELPosted <> 0)"
            Select Case cmbViewBy.Text
                Case Session("gs_Project_CusLabels_0")
                    If ls_ProjectFromReminder.Trim <> String.Empty Then
                        sSQL = sSQL & "AND (ProjectID IN(" & ls_ProjectFromReminder & "))"
                    Else
                        sSQL = sSQL & "AND (ProjectID BETWEEN '" & txtIDFrom.Text.Trim.Replace("'", "''") & "' AND '" & txtIDTo.Text.Trim.Replace("'", "''") & "') "
                    End If
                Case Else
                    If strFilter <> "" Then sSQL = sSQL & " AND (ProjectID IN( SELECT ProjectID FROM Project Where " & strFilter & "))"

            End Select
            sSQL = sSQL & ";"

            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), sSQL)


            'Itemized
            sSQL = "UPDATE TimeEntry SET TEBillStatus = 'L', BRID = "

            ' Time entries are claimed the same way as expenses. TEBillStatus 'N', null or empty
            ' becomes 'L' with this session's BRID, limited to posted entries in the date range
            ' whose BRID is null.
            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    sSQL = sSQL & " '" & Session("BR_SessionGUID").ToString & "' WHERE (TEDate BETWEEN '" & strDFrom & "' AND '" & strDTo & "')"
                Case Else
                    sSQL = sSQL & " {guid {" & Session("BR_SessionGUID").ToString & "}} WHERE (TEDate BETWEEN #" & strDFrom & "# AND #" & strDTo & "#)"
            End Select

            sSQL = sSQL & " AND ((TEBillStatus = 'N') OR (TEBillStatus is Null) OR (TEBillStatus = '')) AND ((BRID is NULL))"
            sSQL = sSQL & " AND (TEPosted <> 0) "
            Select Case cmbViewBy.Text
                Case Session("gs_Project_CusLabels_0")
                    If ls_ProjectFromReminder.Trim <> String.Empty Then
                        sSQL = sSQL & "AND (ProjectID IN(" & ls_ProjectFromReminder & "))"
                    Else
                        sSQL = sSQL & "AND (ProjectID BETWEEN '" & txtIDFrom.Text.Trim.Replace("'", "''") & "' AND '" & txtIDTo.Text.Trim.Replace("'", "''") & "') "
                    End If
                Case Else
                    If strFilter <> "" Then sSQL = sSQL & " AND (ProjectID IN( SELECT ProjectID FROM Project Where " & strFilter & "))"


            End Select
            sSQL = sSQL & ";"

            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), sSQL)

            sSQL = "UPDATE TimeEntry SET BRID = "

            ' Payable time entries ('P' without a TransactionID) get only the BRID, mirroring the
            ' expense case above.
            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    sSQL = sSQL & " '" & Session("BR_SessionGUID").ToString & "' WHERE (TEDate BETWEEN '" & strDFrom & "' AND '" & strDTo & "')"
                Case Else
                    sSQL = sSQL & " {guid {" & Session("BR_SessionGUID").ToString & "}} WHERE (TEDate BETWEEN #" & strDFrom & "# AND #" & strDTo & "#)"
            End Select
            sSQL = sSQL & " AND (TEBillStatus='P' AND TransactionID IS NULL) AND ((BRID is NULL))"
            sSQL = sSQL & " AND (TEPosted <> 0) "
            Select Case cmbViewBy.Text
                Case Session("gs_Project_CusLabels_0")
                    If ls_ProjectFromReminder.Trim <> String.Empty Then
                        sSQL = sSQL & "AND (ProjectID IN(" & ls_ProjectFromReminder & "))"
                    Else
                        sSQL = sSQL & "AND (ProjectID BETWEEN '" & txtIDFrom.Text.Trim.Replace("'", "''") & "' AND '" & txtIDTo.Text.Trim.Replace("'", "''") & "') "
                    End If
                Case Else
                    If strFilter <> "" Then sSQL = sSQL & " AND (ProjectID IN( SELECT ProjectID FROM Project Where " & strFilter & "))"

            End Select

            sSQL = sSQL & ";"

            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), sSQL)
            '***********************************
            '* Only Mark the time if it is Marked for billing
            '***********************************
            sSQL = "UPDATE TimeEntry SET TimeEntry.WUD = 1 "
            ' Sets WUD to 1 where it is still null on the time just marked 'L' for this session.
            ' fp_RetrieveBills multiplies hours and rate by WUD, and a null factor would drop
            ' those entries out of its SUMs. This branch tests for JET, so every other provider,
            ' SQL included, gets the quoted braced GUID.
            sSQL = sSQL & "WHERE (TimeEntry.WUD IS NULL) "
            sSQL = sSQL & "AND (TimeEntry.TEBillStatus='L')"

            Select Case UCase(Session("gs_DataProvider"))
                Case "JET"
                    sSQL = sSQL & " AND (TimeEntry.BRID= {guid {" & Session("BR_SessionGUID").ToString & "}});"
                Case Else
                    sSQL = sSQL & " AND (TimeEntry.BRID= '{" & Session("BR_SessionGUID").ToString & "}');"
            End Select


            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), sSQL)


        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")
        Finally
            ds.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the next free invoice number for a project, with its digits wrapped in braces. For
    ''' example, prefix AB-, InvNum 0041 and postfix -X give "AB-{0042}-X" when that number is
    ''' unused. An empty project ID returns "1000" with no braces. If no project row is found or any
    ''' step throws, the exception is logged and the default "{1000}" is returned.
    ''' </summary>
    Private Function fp_GetNextInvNo(Optional ByVal strProjID As String = "") As String

        Dim dr As DataRow
        Dim strPostFix As String
        Dim lastPos As Integer
        Dim firstPos As Integer
        Dim ValExist As Boolean
        Dim b1 As String
        Dim b2 As String
        Dim b3 As String
        Dim iZ As Integer
        Dim sVal As String
        Dim strCurrInvNum As String
        Dim strLeadingZeros As String
        Dim iDashes As Integer
        Dim strReplace As String
        Dim strInvNumber As String = "{1000}"

        If strProjID = "" Then Return "1000"

        Dim sSQL As String
        sSQL = "Select UseCustomInvNum, InvPrefix, InvNum, InvPostFix from Project where ProjectID = '" & strProjID.Replace("'", "''") & "'"
        Dim dtProj As DataTable = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), sSQL, 1, 10, CInt(Session("MaximumRecords")), True)
        If dtProj.Rows.Count > 0 Then dr = dtProj.Rows(0) Else dr = Nothing

        If Not dr Is Nothing Then
            ' Builds a template of the form prefix{number}postfix. Collapsing doubled braces
            ' handles an InvNum stored with its own braces. When all three fields are empty, the
            ' template falls back to "<ProjectID>-{1000}".
            strPostFix = dr.Item("InvPrefix") & "{" & dr.Item("InvNum") & "}" & dr.Item("InvPostfix")
            strPostFix = strPostFix.Replace("{{", "{")
            strPostFix = strPostFix.Replace("}}", "}")
            If strPostFix = "{}" Then strPostFix = strProjID & "-{1000}"

        End If

        Try
            ' lastPos holds the first "{" and firstPos the first "}" after it. The digits are used
            ' only when both exist in that order; otherwise the default is returned.
            lastPos = strPostFix.IndexOf("{")
            If lastPos >= 0 Then
                firstPos = strPostFix.IndexOf("}", lastPos)
                If firstPos > 0 And firstPos > lastPos Then

                    'We found opening and closing brackets
                    b1 = strPostFix.Substring(0, lastPos)
                    b2 = strPostFix.Substring(lastPos + 1, firstPos - lastPos - 1)
                    b2 = Replace(b2, "{", "")
                    b2 = Replace(b2, "}", "")
                    b3 = strPostFix.Substring(firstPos + 1)

                    If dr.Item("UseCustomInvNum") = -1 Then '->the user changed XX-YYYY right inside the db record for the project
                        b1 = dr.Item("InvPrefix") & ""
                        b2 = dr.Item("InvNum")
                        b3 = dr.Item("InvPostfix") & ""
                    End If

                    ' iZ keeps the original digit count so that leading zeros survive the
                    ' increment: "0099" becomes 100 and is padded back to "0100". When the number
                    ' outgrows its width, as "9999" becoming 10000, iDashes is negative and the
                    ' padding loop does not run, so the wider number is used.
                    iZ = b2.Length
                    Do
                        ' Each pass starts by incrementing, so the stored InvNum itself is never
                        ' returned. Convert.ToInt64 throws on non-digit text, which ends in the
                        ' default through the Catch.
                        b2 = (Convert.ToInt64(b2) + 1).ToString
                        strLeadingZeros = ""
                        iDashes = iZ - b2.Length

                        For iDash As Int16 = 0 To iDashes - 1
                            strLeadingZeros = strLeadingZeros & "0"
                        Next iDash

                        strCurrInvNum = b1 & b2 & b3
                        strReplace = b1 & strLeadingZeros & b2 & b3

                        'Check whether does not exist in table transaction yet

                        ValExist = False
                        ValExist = False

                        If ValExist = False Then
                            ' A number counts as taken if TransactionTable holds either its
                            ' unpadded or its padded form, e.g. AB-100-X or AB-0100-X. A taken
                            ' number sets ValExist, and the loop tries the next one. An empty
                            ' result stores the braced form and ends the loop.
                            sVal = gf_ExecuteQueryScalar("SELECT TransactionInvNum FROM TransactionTable WHERE TransactionInvNum ='" & strCurrInvNum.Replace("'", "''") & "' OR TransactionInvNum ='" & strReplace.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
                            If sVal = "" Then
                                strInvNumber = b1 & "{" & strLeadingZeros & b2 & "}" & b3
                            Else
                                ValExist = True
                            End If
                        End If
                    Loop Until ValExist = False

                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally

        End Try
        Return strInvNumber
    End Function

#End Region
    ''' <summary>
    ''' Recovers the grid row from the sender's client ID. "gridBR_ctl05_txtRetainer" leaves "05",
    ''' and subtracting 2 gives row index 3 for fp_UpdateRowTotals. Row totals are recalculated
    ''' before grid totals. An ID in any other form makes CInt throw, and nothing here catches it.
    ''' </summary>
    Protected Sub txtRetainer_TextChanged(sender As Object, e As EventArgs)
        Dim strTrace As String = sender.clientid
        strTrace = strTrace.Replace("gridBR_ctl", "")
        strTrace = strTrace.Replace("_txtRetainer", "")
        Dim iRow As Integer = CInt(strTrace)
        iRow -= 2
        Call fp_UpdateRowTotals(iRow, "Retainer", False)
        Call fp_UpdateGridTotals()
    End Sub

    Protected Sub txtAmtNextDue_TextChanged(sender As Object, e As EventArgs)
        Dim strTrace As String = sender.clientid
        strTrace = strTrace.Replace("gridBR_ctl", "")
        strTrace = strTrace.Replace("_txtAmtNextDue", "")
        Dim iRow As Integer = CInt(strTrace)
        iRow -= 2
        ' Uses the same ID-to-row mapping as txtRetainer_TextChanged. Recalculation is skipped
        ' when the request field named by postEventSourceID equals "UpdateBRGrid".
        If Request(postEventSourceID) <> "UpdateBRGrid" Then
            Call fp_UpdateRowTotals(iRow, "AmtNextDue", False)
            Call fp_UpdateGridTotals()
        End If

    End Sub

End Class
