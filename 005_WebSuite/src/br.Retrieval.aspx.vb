Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.Page
Imports System.Globalization

Partial Class br
    Inherits BasePage

    ''' <summary>
    ''' Builds the billing review rows for projects matching strFilter. Ten aggregate queries share
    ''' one adapter and fill named tables in dssrc. Each PTran row is then looked up in the others;
    ''' if it has marked time, marked expenses or a due schedule line, it is written to slot CNTR3
    ''' of the parallel fs_ arrays and passed to fp_AddData. The time and expense queries see only
    ''' entries marked 'L' with this session's BRID, so fp_GetProjSettings must run first with the
    ''' same dates and filter.
    ''' </summary>
    Private Sub fp_RetrieveBills(ByVal strFilter As String)

        Dim SQL As String
        Dim dssrc As New DataSet
        Dim CDA As OleDb.OleDbDataAdapter = Nothing
        Dim row As DataRow()
        Dim CNTR3 As Integer
        Dim i As Int16
        Dim k As Integer
        Dim m As Long
        Dim DO_IT_ANYWAY As Boolean
        Dim FromClientID As String
        'Added for Sa0069
        Dim TEPerc As String
        Dim ELPerc As String
        ' The three dictionaries are passed only to fp_RecalRetainerBS. Amounts found in them are
        ' subtracted from the client, root-project and project retainer offered to later rows in
        ' this loop. mRetainer is keyed by client ID and minParentRetainer by root project.
        ' mParentRetainer is looked up both by root project and by project ID.
        Dim mRetainer As New Collections.Generic.Dictionary(Of String, String)
        Dim mParentRetainer As New Collections.Generic.Dictionary(Of String, String)
        Dim minParentRetainer As New Collections.Generic.Dictionary(Of String, String)
        Dim fstempAmtNextDue As String
        ' Used as the FORMAT mask in the non-SQL queries. Commas in the session setting are turned
        ' into dots before it is inserted.
        Dim NumberFormat As String = CStr(Session("NumberFormat")).Replace(",", ".")
        Try
            fi_Rows = 0

            f_dtBillingReview.Clear()

            Dim tmpTEStartDate As String
            Dim tmpTEEndDate As String

            ' If either date box holds text that CDate cannot read, CDate throws here. The outer
            ' Catch logs it and nothing is loaded.
            tmpTEStartDate = mdlGProc.MakeUSDATE(CDate(txtDateFrom.Text), False)
            tmpTEEndDate = mdlGProc.MakeUSDATE(CDate(txtDateTo.Text), False)

            ' PTE holds one row per project with hours and tax-inclusive billable time. Per entry,
            ' AmtBillable is WUD × hours × rate × (1 + (tax1 + tax2 + tax3) / 100). WUD 1 and 10
            ' hours at 100 with taxes 5, 0, 0 give 1050. ServiceAmt is the same without tax
            ' (1000). AvgofWUD is used in the loop to flag projects whose WUD differs from 1.
            SQL = "SELECT TimeEntry.ProjectID, Sum(TimeEntry.TEHours) AS Hrs, "
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' On SQL, each entry is cast to DECIMAL(14,4) and rounded to 2 places before
                ' summing. The other branch formats each entry with the NumberFormat mask instead.
                ' Either way, the sums add per-entry rounded values.
                SQL = SQL & "SUM(ROUND(CAST((TimeEntry.WUD)*TimeEntry.TEHours*TimeEntry.TEBillRate*(1+(((TimeEntry.tetax1)+ "
                SQL = SQL & "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100)) AS DECIMAL(14,4))," & 2 & ")) AS AmtBillable, "
                ' TEXtraWork is -1 on extra-work entries, as the TEXtraWork = -1 test in the
                ' schedule branch shows, so the -1 factor makes their amount positive.
                ' ExtraTaxAmount applies the same factor to the tax part alone.
                SQL = SQL & "SUM(ROUND(CAST(-1*(TimeEntry.TEXtraWork) * (TimeEntry.WUD)*TimeEntry.TEHours*TimeEntry.TEBillRate AS DECIMAL(14,4))," & 2 & ")) AS ExtraAmount, "
                SQL = SQL & "SUM(ROUND(CAST(-1*(TimeEntry.TEXtraWork) *(TimeEntry.WUD)*TimeEntry.TEHours*TimeEntry.TEBillRate*((((TimeEntry.tetax1)+ "
                SQL = SQL & "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100)) AS DECIMAL(14,4))," & 2 & ")) AS ExtraTaxAmount , "
                SQL = SQL & "MAX(Project.ClientID) AS ClientID, SUM(ROUND(CAST((TimeEntry.WUD)*TimeEntry.TEHours*"
                SQL = SQL & "TimeEntry.TEBillRate AS DECIMAL(14,4))," & 2 & ")) AS ServiceAmt, Avg(TimeEntry.WUD) AS AvgofWUD "
            Else
                SQL = SQL & "SUM(FORMAT((TimeEntry.WUD)*TimeEntry.TEHours*TimeEntry.TEBillRate*(1+(((TimeEntry.tetax1)+ "
                SQL = SQL & "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100)),'" & NumberFormat & "')) AS AmtBillable, "
                SQL = SQL & "SUM(FORMAT(-1 * (TimeEntry.TEXtraWork) * (TimeEntry.WUD)*TimeEntry.TEHours*TimeEntry.TEBillRate,'" & NumberFormat & "')) AS ExtraAmount, "
                SQL = SQL & "SUM(FORMAT(-1 * (TimeEntry.TEXtraWork) * (TimeEntry.WUD)*TimeEntry.TEHours*TimeEntry.TEBillRate*((((TimeEntry.tetax1)+ "
                SQL = SQL & "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100)),'" & NumberFormat & "')) AS ExtraTaxAmount, "
                SQL = SQL & "MAX(Project.ClientID) AS ClientID, SUM(FORMAT((TimeEntry.WUD)*TimeEntry.TEHours*"
                SQL = SQL & "TimeEntry.TEBillRate,'" & NumberFormat & "')) AS ServiceAmt, Avg(TimeEntry.WUD) AS AvgofWUD "
            End If
            ' Employee control applies when security is on, the control is not skipped and the
            ' user is not SUPERVISOR. The join through EmployeeControl then limits the sums to
            ' projects listed for this user with ControlType 1, and the matching WHERE condition
            ' is appended after the filter. The same three-part test guards every query below
            ' except Transac2.
            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And (Session("gs_UserID") & "").ToUpper <> "SUPERVISOR" Then
                SQL = SQL & " FROM EmployeeControl INNER JOIN (Project INNER JOIN TimeEntry ON Project.ProjectID = TimeEntry.ProjectID )"
                SQL = SQL & " ON EmployeeControl.ControlID =Project.ProjectID  "
            Else
                SQL = SQL & " FROM Project INNER JOIN TimeEntry ON Project.ProjectID = TimeEntry.ProjectID "
            End If
            ' Only posted, billable time marked 'L' and stamped with this session's BRID is
            ' counted. The GUID literal follows the provider: JET gets {guid {...}}, and anything
            ' else gets a quoted braced string.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                SQL = SQL & "WHERE (((TimeEntry.TEBillStatus)='L') AND "
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    SQL = SQL & " ((TimeEntry.BRID)= {guid {" & Session("BR_SessionGUID").ToString & "}})  AND ((TimeEntry.TEBill)=-1) AND "
                Else
                    SQL = SQL & " ((TimeEntry.BRID)= '{" & Session("BR_SessionGUID").ToString & "}')  AND ((TimeEntry.TEBill)=-1) AND "
                End If
            Else
                SQL = SQL & "WHERE (((TimeEntry.TEBillStatus)='L') AND "
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    SQL = SQL & " ((TimeEntry.BRID)= {guid {" & Session("BR_SessionGUID").ToString & "}})  AND ((TimeEntry.TEBill)=-1) AND "
                Else
                    SQL = SQL & " ((TimeEntry.BRID)= '{" & Session("BR_SessionGUID").ToString & "}')  AND ((TimeEntry.TEBill)=-1) AND "
                End If
            End If
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                SQL = SQL & "((TimeEntry.TEDate) Between '" & tmpTEStartDate & "' And '" & tmpTEEndDate & "') AND "
            Else
                SQL = SQL & "((TimeEntry.TEDate) Between #" & tmpTEStartDate & "# And #" & tmpTEEndDate & "#) AND "
            End If
            ' strFilter is spliced between AND clauses inside the open parentheses. It must
            ' therefore be a non-empty, complete condition with balanced parentheses.
            SQL = SQL & strFilter
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                SQL = SQL & " AND ((TimeEntry.TEPosted)=-1)) "
            Else
                SQL = SQL & " AND ((TimeEntry.TEPosted)=-1)) "
            End If
            ' The employee-control condition follows the closing parenthesis of the main group, so
            ' it applies on top of every other condition.
            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                SQL = SQL & " AND (EmployeeControl.ControlType=1 AND  EmployeeControl.EmployeeID='" & Session("gs_UserID") & "')"
            End If

            ' Grouping by ProjectID gives at most one PTE row per project. This is why the loop
            ' reads only row(0) of each Select.
            SQL = SQL & " GROUP BY TimeEntry.ProjectID "
            SQL = SQL & " ORDER BY TimeEntry.ProjectID; "
            If Not (dssrc.Tables("PTE") Is Nothing) Then        'will fail on first time, if not exit
                dssrc.Tables("PTE").Clear()
            End If

            ' One adapter on the session connection serves every fill below. Only its CommandText
            ' changes between fills, and the Finally disposes it.
            CDA = New OleDb.OleDbDataAdapter(SQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            CDA.Fill(dssrc, "PTE")
            ' The unapproved counts run in their own Try. A failure there is logged and the
            ' retrieval continues without them.
            Try
                Dim strUnApprovedTE As String = ""
                If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    ' Counts the time entries in the date range whose TEPosted is null or 0, and
                    ' stores the result in fs_UnApprovedTE. The range restriction comes from the
                    ' text boxes and the view-by choice, not from strFilter.
                    strUnApprovedTE = " SELECT COUNT(*) FROM (TimeEntry  "
                    strUnApprovedTE += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Session("gs_UserID") & "') EC "
                    strUnApprovedTE += " ON TimeEntry.ProjectID = EC.ControlID) "
                    strUnApprovedTE += "LEFT JOIN Project ON TimeEntry.ProjectID = Project.ProjectID "
                    strUnApprovedTE += "WHERE "
                Else
                    strUnApprovedTE = "SELECT COUNT(*) FROM TimeEntry "
                    strUnApprovedTE += "LEFT JOIN Project On TimeEntry.ProjectID = Project.ProjectID "
                    strUnApprovedTE += "WHERE "
                End If

                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    strUnApprovedTE += "((TimeEntry.TEDate) Between '" & tmpTEStartDate & "' And '" & tmpTEEndDate & "') "
                Else
                    strUnApprovedTE += "((TimeEntry.TEDate) Between #" & tmpTEStartDate & "# And #" & tmpTEEndDate & "#) "
                End If
                ' The text-box range applies to ProjectID for the project label and to
                ' Project.EmployeeID for that label followed by " Manager". It applies to
                ' Project.ClientID for the client label. Any other choice counts every unposted
                ' entry in the date range, and in that case the LEFT JOIN keeps entries whose
                ' project row is missing.
                Dim viewBy As String = cmbViewBy.Text
                If viewBy = Session("gs_Project_CusLabels_0") Then
                    strUnApprovedTE += "AND (TimeEntry.ProjectID Between '" & txtIDFrom.Text.Replace("'", "''") & "' And '" & txtIDTo.Text.Replace("'", "''") & "') "
                ElseIf viewBy = Session("gs_Project_CusLabels_0") & " Manager" Then
                    strUnApprovedTE += "AND (Project.EmployeeID Between '" & txtIDFrom.Text.Replace("'", "''") & "' And '" & txtIDTo.Text.Replace("'", "''") & "') "
                ElseIf viewBy = Session("Client_CustomLabel") Then
                    strUnApprovedTE += "AND (Project.ClientID Between '" & txtIDFrom.Text.Replace("'", "''") & "' And '" & txtIDTo.Text.Replace("'", "''") & "') "
                End If
                strUnApprovedTE += "AND (TimeEntry.TEPosted IS NULL OR TimeEntry.TEPosted = 0);"
                fs_UnApprovedTE = ""
                fs_UnApprovedTE = gf_ExecuteQueryScalar(strUnApprovedTE, Session("cnGlobal"))
                Dim strUnApprovedEL As String = ""
                If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    ' The expense count mirrors the time count above. It counts unposted
                    ' ExpenseLog rows in the date range for the same view-by range and stores the
                    ' result in fs_UnApprovedEL.
                    strUnApprovedEL = " SELECT COUNT(*) FROM (ExpenseLog  "
                    strUnApprovedEL += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Session("gs_UserID") & "') EC "
                    strUnApprovedEL += " ON ExpenseLog.ProjectID = EC.ControlID) "
                    strUnApprovedEL += "LEFT JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID "
                    strUnApprovedEL += "WHERE "
                Else
                    strUnApprovedEL = "SELECT COUNT(*) FROM ExpenseLog "
                    strUnApprovedEL += "LEFT JOIN Project On ExpenseLog.ProjectID = Project.ProjectID "
                    strUnApprovedEL += "WHERE "
                End If

                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    strUnApprovedEL += "((ExpenseLog.ELDate) Between '" & tmpTEStartDate & "' And '" & tmpTEEndDate & "') "
                Else
                    strUnApprovedEL += "((ExpenseLog.ELDate) Between #" & tmpTEStartDate & "# And #" & tmpTEEndDate & "#) "
                End If
                Dim viewValue As String = cmbViewBy.Text
                If viewValue = Session("gs_Project_CusLabels_0") Then
                    strUnApprovedEL += "AND (ExpenseLog.ProjectID Between '" & txtIDFrom.Text.Replace("'", "''") & "' And '" & txtIDTo.Text.Replace("'", "''") & "') "
                ElseIf viewValue = Session("gs_Project_CusLabels_0") & " Manager" Then
                    strUnApprovedEL += "AND (Project.EmployeeID Between '" & txtIDFrom.Text.Replace("'", "''") & "' And '" & txtIDTo.Text.Replace("'", "''") & "') "
                ElseIf viewValue = Session("Client_CustomLabel") Then
                    strUnApprovedEL += "AND (Project.ClientID Between '" & txtIDFrom.Text.Replace("'", "''") & "' And '" & txtIDTo.Text.Replace("'", "''") & "') "
                End If
                strUnApprovedEL += "AND (ExpenseLog.ELPosted IS NULL OR ExpenseLog.ELPosted = 0);"
                fs_UnApprovedEL = ""
                fs_UnApprovedEL = gf_ExecuteQueryScalar(strUnApprovedEL, Session("cnGlobal"))
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try

            ' PEL gives, per project, Exp as the tax-inclusive charge and ExpAmt as the charge
            ' with the three taxes removed. ExpAmt is rounded to DecimalPlacesForAmounts, so 110
            ' with taxes totalling 10 gives 100. ExtraExpAmount and ExtraExpTaxAmount apply the
            ' same split weighted by -1 × ELXtra; with ELXtra -1, a charge of 110 gives 100 and
            ' 10.
            SQL = "SELECT ExpenseLog.ProjectID, SUM(ExpenseLog.ELChgAmt) AS Exp, "
            SQL = SQL & "MAX(Project.ClientID) AS ClientID, "
            SQL += "Sum(Round(ExpenseLog.ElchgAmt / (1 + ((ExpenseLog.ElTax1+ExpenseLog.ElTax2+ExpenseLog.ElTax3)/100))," & System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) as ExpAmt, "
            SQL += "Sum(Round( -1 * ExpenseLog.ELXtra * ExpenseLog.ElchgAmt / (1+((ExpenseLog.ElTax1+ExpenseLog.ElTax2+ExpenseLog.ElTax3)/100))," & System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) as ExtraExpAmount, "
            SQL += "Sum(Round(( -1 * ExpenseLog.ELXtra * ExpenseLog.ElchgAmt / (1+((ExpenseLog.ElTax1+ExpenseLog.ElTax2+ExpenseLog.ElTax3)/100)))*((ExpenseLog.ElTax1+ExpenseLog.ElTax2+ExpenseLog.ElTax3)/100)," & System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) as ExtraExpTaxAmount "
            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                SQL = SQL & " FROM EmployeeControl INNER JOIN (Project INNER JOIN ExpenseLog ON Project.ProjectID = ExpenseLog.ProjectID ) "
                SQL = SQL & " ON  EmployeeControl.ControlID =Project.ProjectID "
            Else
                SQL = SQL & " FROM Project INNER JOIN ExpenseLog ON Project.ProjectID = ExpenseLog.ProjectID "
            End If
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' Only posted, billable expenses marked 'L' with this session's BRID and dated in
                ' the range are summed. The parenthesis after strFilter closes the group opened
                ' after WHERE.
                SQL = SQL & "WHERE (((ExpenseLog.ELBilled)='L') AND "
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    SQL = SQL & " ((ExpenseLog.BRID)= {guid {" & Session("BR_SessionGUID").ToString & "}}) AND ((ExpenseLog.ELPosted)= -1) AND "
                Else
                    SQL = SQL & " ((ExpenseLog.BRID)= '{" & Session("BR_SessionGUID").ToString & "}') AND ((ExpenseLog.ELPosted)= -1) AND "
                End If
            Else
                SQL = SQL & "WHERE (((ExpenseLog.ELBilled)='L') AND "
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    SQL = SQL & " ((ExpenseLog.BRID)= {guid {" & Session("BR_SessionGUID").ToString & "}}) AND ((ExpenseLog.ELPosted)= -1) AND "
                Else
                    SQL = SQL & " ((ExpenseLog.BRID)= '{" & Session("BR_SessionGUID").ToString & "}') AND ((ExpenseLog.ELPosted)= -1) AND "
                End If
            End If

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                SQL = SQL & "((ExpenseLog.ELBillable)= -1) AND "
            Else
                SQL = SQL & "((ExpenseLog.ELBillable)= -1) AND "
            End If
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                SQL = SQL & "((ExpenseLog.ELDate) Between '" & tmpTEStartDate & "' And '" & tmpTEEndDate & "') AND "
            Else
                SQL = SQL & "((ExpenseLog.ELDate) Between #" & tmpTEStartDate & "# And #" & tmpTEEndDate & "#) AND "
            End If
            SQL = SQL & strFilter & ") "
            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And (Session("gs_UserID").ToUpper) <> "SUPERVISOR" Then
                SQL = SQL & " AND (EmployeeControl.ControlType=1 AND  EmployeeControl.EmployeeID='" & Session("gs_UserID") & "')"
            End If
            SQL = SQL & " GROUP BY ExpenseLog.ProjectID "
            SQL = SQL & " ORDER BY ExpenseLog.ProjectID; "

            If Not (dssrc.Tables("PEL") Is Nothing) Then        'will fail on first time, if not exit
                dssrc.Tables("PEL").Clear()
            End If


            CDA.SelectCommand.CommandText = SQL
            CDA.Fill(dssrc, "PEL")


            ' VTE repeats the PTE amounts as Ven* columns, restricted to time by employees whose
            ' Employee.IsSub is -1. Every VTE row also meets all PTE conditions, so in the loop a
            ' VTE match occurs only for a project that already took a slot from PTE.
            SQL = "SELECT TimeEntry.ProjectID, "
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                SQL = SQL & "SUM(ROUND(CAST((TimeEntry.WUD)*TimeEntry.TEHours*TimeEntry.TEBillRate*(1+(((TimeEntry.tetax1)+ "
                SQL = SQL & "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100)) AS DECIMAL(14,4))," & 2 & ")) AS VenAmtBillable, "
                SQL = SQL & "SUM(ROUND(CAST(-1 * (TimeEntry.TEXtraWork) * (TimeEntry.WUD)*TimeEntry.TEHours*TimeEntry.TEBillRate AS DECIMAL(14,4))," & 2 & ")) AS VenExtraAmount, "
                SQL = SQL & "SUM(ROUND(CAST(-1*(TimeEntry.TEXtraWork) *(TimeEntry.WUD)*TimeEntry.TEHours*TimeEntry.TEBillRate*((((TimeEntry.tetax1)+ "
                SQL = SQL & "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100)) AS DECIMAL(14,4))," & 2 & ")) AS VenExtraTaxAmount , "
                SQL = SQL & "SUM(ROUND(CAST((TimeEntry.WUD)*TimeEntry.TEHours*TimeEntry.TEBillRate AS DECIMAL(14,4))," & 2 & ")) AS VenServiceAmt "
            Else
                SQL = SQL & "SUM(FORMAT((TimeEntry.WUD)*TimeEntry.TEHours*TimeEntry.TEBillRate*(1+(((TimeEntry.tetax1)+ "
                SQL = SQL & "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100)),'" & NumberFormat & "')) AS VenAmtBillable, "
                SQL = SQL & "SUM(FORMAT(-1 * (TimeEntry.TEXtraWork) * (TimeEntry.WUD)*TimeEntry.TEHours*TimeEntry.TEBillRate,'" & NumberFormat & "')) AS VenExtraAmount, "
                SQL = SQL & "SUM(FORMAT(-1 * (TimeEntry.TEXtraWork) * (TimeEntry.WUD)*TimeEntry.TEHours*TimeEntry.TEBillRate*((((TimeEntry.tetax1)+ "
                SQL = SQL & "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100)),'" & NumberFormat & "')) AS VenExtraTaxAmount, "
                SQL = SQL & "SUM(FORMAT((TimeEntry.WUD)*TimeEntry.TEHours*TimeEntry.TEBillRate,'" & NumberFormat & "')) AS VenServiceAmt "
            End If
            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                ' Here the WHERE is opened after the joins. Under employee control, its condition
                ' becomes the first AND term and the status group follows it.
                SQL = SQL & " FROM EmployeeControl INNER JOIN ((Project INNER JOIN TimeEntry ON Project.ProjectID = TimeEntry.ProjectID ) INNER JOIN Employee on TimeEntry.EmployeeID = Employee.EmployeeID)"
                SQL = SQL & " ON  EmployeeControl.ControlID = Project.ProjectID "
                SQL = SQL & " WHERE Employee.IsSub = -1 AND "
            Else
                SQL = SQL + "FROM (Project INNER JOIN TimeEntry on Project.ProjectID = TimeEntry.ProjectID) "
                SQL = SQL + "INNER JOIN Employee on TimeEntry.EmployeeID = Employee.EmployeeID "
                SQL = SQL + "WHERE Employee.IsSub = -1 AND "
            End If
            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                SQL = SQL & "  (EmployeeControl.ControlType=1 AND  EmployeeControl.EmployeeID='" & Session("gs_UserID") & "') AND "
            End If

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                SQL = SQL & "(((TimeEntry.TEBillStatus)='L') AND "
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    SQL = SQL & " ((TimeEntry.BRID)= {guid {" & Session("BR_SessionGUID").ToString & "}})  AND ((TimeEntry.TEBill)=-1) AND "
                Else
                    SQL = SQL & " ((TimeEntry.BRID)= '{" & Session("BR_SessionGUID").ToString & "}')  AND ((TimeEntry.TEBill)=-1) AND "
                End If
            Else
                SQL = SQL & "(((TimeEntry.TEBillStatus)='L') AND "
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    SQL = SQL & " ((TimeEntry.BRID)= {guid {" & Session("BR_SessionGUID").ToString & "}}) AND ((TimeEntry.TEBill)=-1) AND "
                Else
                    SQL = SQL & " ((TimeEntry.BRID)= '{" & Session("BR_SessionGUID").ToString & "}') AND ((TimeEntry.TEBill)=-1) AND "
                End If
            End If

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                SQL = SQL & "((TimeEntry.TEDate) Between '" & tmpTEStartDate & "' And '" & tmpTEEndDate & "') AND "
            Else
                SQL = SQL & "((TimeEntry.TEDate) Between #" & tmpTEStartDate & "# And #" & tmpTEEndDate & "#) AND "
            End If
            SQL = SQL & strFilter
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                SQL = SQL & " AND ((TimeEntry.TEPosted)=-1)) "
            Else
                SQL = SQL & " AND ((TimeEntry.TEPosted)=-1)) "
            End If

            SQL = SQL & " GROUP BY TimeEntry.ProjectID "
            SQL = SQL & " ORDER BY TimeEntry.ProjectID; "
            If Not (dssrc.Tables("VTE") Is Nothing) Then        'will fail on first time, if not exit
                dssrc.Tables("VTE").Clear()
            End If


            With CDA
                .SelectCommand.CommandText = SQL
                .Fill(dssrc, "VTE")
            End With

            ' VEL does for expenses what VTE does for time, limited to IsSub employees. Unlike
            ' PEL, VenExpAmt and VenExtraExpAmount are summed without rounding. Its rows meet
            ' every PEL condition, so a match implies a slot taken through PEL.
            SQL = "SELECT ExpenseLog.ProjectID, SUM(ExpenseLog.ELChgAmt) AS VenExp, "
            SQL = SQL & "Sum(ExpenseLog.ElchgAmt/(1 + ((ExpenseLog.ElTax1+ExpenseLog.ElTax2+ExpenseLog.ElTax3)/100))) as VenExpAmt, "
            SQL = SQL & "Sum( -1 * ExpenseLog.ELXtra * ExpenseLog.ElchgAmt / (1+((ExpenseLog.ElTax1+ExpenseLog.ElTax2+ExpenseLog.ElTax3)/100))) as VenExtraExpAmount "
            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                SQL = SQL & " FROM EmployeeControl INNER JOIN ((Project INNER JOIN ExpenseLog ON Project.ProjectID = ExpenseLog.ProjectID ) INNER JOIN Employee on ExpenseLog.EmployeeID = Employee.EmployeeID )"
                SQL = SQL & " ON  EmployeeControl.ControlID = Project.ProjectID "
                SQL = SQL & " WHERE Employee.IsSub = -1 AND "
            Else
                SQL = SQL + "FROM (Project INNER JOIN ExpenseLog on Project.ProjectID = ExpenseLog.ProjectID) "
                SQL = SQL + "INNER JOIN Employee on ExpenseLog.EmployeeID = Employee.EmployeeID "
                SQL = SQL + "WHERE Employee.IsSub = -1 AND "
            End If

            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                SQL = SQL & " (EmployeeControl.ControlType=1 AND  EmployeeControl.EmployeeID='" & Session("gs_UserID") & "') AND "
            End If

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                SQL = SQL & "(((ExpenseLog.ELBilled)='L') AND "
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    SQL = SQL & " ((ExpenseLog.BRID)= {guid {" & Session("BR_SessionGUID").ToString & "}}) AND ((ExpenseLog.ELPosted)=-1) AND "
                Else
                    SQL = SQL & " ((ExpenseLog.BRID)= '{" & Session("BR_SessionGUID").ToString & "}') AND ((ExpenseLog.ELPosted)=-1) AND "
                End If
            Else
                SQL = SQL & "(((ExpenseLog.ELBilled)='L') AND "
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    SQL = SQL & " ((ExpenseLog.BRID)= {guid {" & Session("BR_SessionGUID").ToString & "}}) AND ((ExpenseLog.ELPosted)=-1) AND "
                Else
                    SQL = SQL & " ((ExpenseLog.BRID)= '{" & Session("BR_SessionGUID").ToString & "}') AND ((ExpenseLog.ELPosted)=-1) AND "
                End If
            End If


            If UCase(Session("gs_DataProvider")) = "SQL" Then
                SQL = SQL & "((ExpenseLog.ELBillable)=-1) AND "
            Else
                SQL = SQL & "((ExpenseLog.ELBillable)=-1) AND "
            End If

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                SQL = SQL & "((ExpenseLog.ELDate) Between '" & tmpTEStartDate & "' And '" & tmpTEEndDate & "') AND "
            Else
                SQL = SQL & "((ExpenseLog.ELDate) Between #" & tmpTEStartDate & "# And #" & tmpTEEndDate & "#) AND "
            End If
            SQL = SQL & strFilter & ") "
            SQL = SQL & " GROUP BY ExpenseLog.ProjectID "
            SQL = SQL & " ORDER BY ExpenseLog.ProjectID;"

            If Not (dssrc.Tables("VEL") Is Nothing) Then        'will fail on first time, if not exit
                dssrc.Tables("VEL").Clear()
            End If
            With CDA
                .SelectCommand.CommandText = SQL
                .Fill(dssrc, "VEL")
            End With

            ' PTran drives the loop: one row per project matching strFilter, with sums over its
            ' TransactionTable rows. Project attributes come through Max/Min because of the
            ' grouping. The LEFT JOIN keeps projects with no transactions, whose sums are null.
            ' The IsLateFeeInvoice IS NULL test lets those projects through while excluding
            ' late-fee invoices. AmtOwed is billed minus paid, so 5000 billed and 3000 applied
            ' gives 2000.
            SQL = "SELECT SUM(TransactionTable.TransactionPayAmtApplied) AS AmtPaid, "
            SQL = SQL & "SUM(TransactionTable.TransactionInvBillAmt) AS AmtBilled, (Sum(TransactionTable.TransactionInvBillAmt))-(Sum(TransactionTable.TransactionPayAmtApplied)) AS AmtOwed, "
            SQL = SQL & "SUM(TransactionTable.ServiceAmt) AS ServiceAmtBilledtoDate, SUM(TransactionTable.ExpAmt) AS ExpAmtBilledtoDate, "
            SQL = SQL & "SUM(TransactionTable.ServiceTaxAmt) AS ServiceTaxAmtBilledtoDate, "
            SQL = SQL & "SUM(TransactionTable.FixedFee) AS FixedFeeAmtBilledtoDate, "
            SQL = SQL & "SUM(TransactionTable.MainServiceTaxAmt) AS MSTBilledToDate, "
            SQL = SQL & "SUM(TransactionTable.MainExpenseTaxAmt) AS METBilledToDate, "
            SQL = SQL & "SUM(TransactionTable.ExpTaxAmt) AS ExpTaxAmtBilledToDate, "
            SQL = SQL & "SUM(TransactionTable.ExtraAmount) AS ExtraAmountBilledToDate, "
            SQL = SQL & "SUM(TransactionTable.RetainageAmount) AS RetainageAmountToDate, "
            SQL = SQL & "SUM(TransactionTable.FixedFee) AS FixedFeeToDate, "
            SQL = SQL & "SUM(TransactionTable.RetainagePayAmt) AS RetainagePayAmtToDate, "
            SQL = SQL & "SUM(TransactionTable.ExtraTaxAmount) AS ExtraTaxAmtBilledToDate, "
            SQL = SQL & "SUM(TransactionTable.ExtraExpAmount) AS ExtraExpAmountBilledToDate, "
            SQL = SQL & "SUM(TransactionTable.ExtraExpTaxAmount) AS ExtraExpTaxAmtBilledToDate, "
            SQL = SQL & "Max(Project.ClientID) AS ClientID, Max(Project.CliConID) as CliConID, Max(Project.EmployeeID) AS ProjMgr, "
            SQL = SQL & "Min(Project.Joint_Invoice) AS Joint_Invoice, Max(Project.PercentComplete) AS PercentComplete, "
            SQL = SQL & "Max(Project.ProjectBillSchedRecurrAmt) AS RecurrAmt, Max(Project.ProjectBillSchedFreq) "
            SQL = SQL & "AS BSFreq, Project.ProjectID AS ProjID, Max(Project.ProjectName) AS Description, Max(Project.ProjectPONum) as ProjectPONum, "
            SQL = SQL & "Max(Project.ProjectConType) AS ConType, Max(Project.ProjectConAmt) AS ConAmt, Max(Project.DueDate) AS DueDate, "
            SQL = SQL & "Max(Project.ParentProjectID) AS ParentProject,"
            SQL = SQL & "Max(Project.PhaseDescription) as PhaseDescription,"
            SQL = SQL & "Max(Project.ProjectStatus) as ProjectStatus,"
            If UCase(Session("gs_DataProvider")).ToUpper = "SQL" Then
                ' On SQL, the ID columns are converted to VARCHAR(40) before MAX. The loop reads
                ' them as text with Convert.ToString or ToString either way.
                SQL = SQL & "Max(CONVERT(VARCHAR(40),Project.TermID)) as TermID, Max(CONVERT(VARCHAR(40),Project.CurrencyID)) as CurrencyID, "
                SQL = SQL & "Max(CONVERT(VARCHAR(40),Project.ClassID)) as ClassID,"
            Else
                SQL = SQL & "Max(Project.TermID) as TermID, Max(Project.CurrencyID) as CurrencyID, "
                SQL = SQL & "MAX(Project.ClassID) As ClassID,"
            End If
            SQL = SQL & "MAX(Project.ARAccountID) As ARAccountID,"
            SQL = SQL & "MAX(Project.IncomeAccountID) As IncomeAccountID,"
            SQL = SQL & "Max(Project.MainServiceTax) as MainServiceTax, Max(Project.MainExpenseTax) as MainExpenseTax, Max(Project.SelectionFlag) AS SelectionFlag,"
            SQL = SQL & "Max(Project.LinkTEToInvoices) as LinkTEToInvoices, Max(Project.LinkELToInvoices) as LinkELToInvoices "
            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                SQL = SQL & " FROM EmployeeControl INNER JOIN (Project LEFT JOIN TransactionTable ON Project.ProjectID = TransactionTable.ProjectID)"
                SQL = SQL & " ON EmployeeControl.ControlID = Project.ProjectID  "
            Else
                SQL = SQL & " FROM Project LEFT JOIN TransactionTable ON Project.ProjectID = TransactionTable.ProjectID "
            End If
            ' PTran is filtered by strFilter alone, with no date or BRID condition. Every matching
            ' project is therefore visited, and the checks in the loop decide whether it gets a
            ' slot.
            SQL = SQL & " WHERE (" & strFilter & ") "
            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                SQL = SQL & " AND (EmployeeControl.ControlType=1 AND  EmployeeControl.EmployeeID='" & Session("gs_UserID") & "') "
            End If
            SQL = SQL & "AND (TransactionTable.IsLateFeeInvoice IS NULL OR TransactionTable.IsLateFeeInvoice = 0) "
            SQL = SQL & " GROUP BY Project.ProjectID "
            SQL = SQL & " ORDER BY Project.ProjectID; "
            If Not (dssrc.Tables("PTran") Is Nothing) Then        'will fail on first time, if not exit
                dssrc.Tables("PTran").Clear()
            End If

            With CDA
                .SelectCommand.CommandText = SQL
                .Fill(dssrc, "PTran")
            End With

            If UCase(Session("gs_DataProvider")).ToUpper = "SQL" Then
                ' Pay sums retainer payments (PayRetainer = -1) per transaction ProjectID as
                ' RetPayAmt. The loop reads it for the project itself and for the ID that
                ' gf_GetGrandParentOfProject returns for the project's root.
                SQL = "SELECT Max(CONVERT(VARCHAR(40),Payment.PayID)) AS MaxOfPayID, Max(Payment.ClientID) "
            Else
                SQL = "SELECT Max(Payment.PayID) AS MaxOfPayID, Max(Payment.ClientID) "
            End If
            SQL = SQL & "AS MaxOfClientID, Sum(Payment.PayAmt) AS RetPayAmt, TransactionTable.ProjectID "

            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                SQL = SQL & " FROM EmployeeControl INNER JOIN (Payment INNER JOIN TransactionTable ON Payment.PayID = TransactionTable.PayID)"
                SQL = SQL & " ON EmployeeControl.ControlID = TransactionTable.ProjectID  "
            Else
                SQL = SQL & " FROM Payment LEFT JOIN TransactionTable ON Payment.PayID = TransactionTable.PayID "
            End If

            SQL = SQL & "WHERE (Payment.PayRetainer = -1) "
            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                SQL = SQL & " AND (EmployeeControl.ControlType=1 AND  EmployeeControl.EmployeeID='" & Session("gs_UserID") & "') "
            End If
            SQL = SQL & "AND (TransactionTable.IsLateFeeInvoice IS NULL OR TransactionTable.IsLateFeeInvoice = 0) "
            SQL = SQL & " GROUP BY TransactionTable.ProjectID "
            SQL = SQL & " ORDER BY TransactionTable.ProjectID;"

            If Not (dssrc.Tables("Pay") Is Nothing) Then        'will fail on first time, if not exit
                dssrc.Tables("Pay").Clear()
            End If

            With CDA
                .SelectCommand.CommandText = SQL
                .Fill(dssrc, "Pay")
            End With

            ' Transac sums, per project, PRA as RetAmtApplied and CRA as ClientRetAmtApplied. It
            ' covers transactions with a non-zero InvRetainerAmtApplied and excludes late-fee
            ' invoices.
            SQL = "SELECT TransactionTable.ProjectID, Sum(TransactionTable.PRA) AS RetAmtApplied, "
            SQL = SQL & "SUM(TransactionTable.CRA) AS ClientRetAmtApplied "
            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                SQL = SQL & " FROM EmployeeControl INNER JOIN TransactionTable ON EmployeeControl.ControlID = TransactionTable.ProjectID  "
            Else
                SQL = SQL & " FROM TransactionTable "
            End If
            SQL = SQL & " WHERE (TransactionTable.InvRetainerAmtApplied <> 0) "
            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                SQL = SQL & " AND (EmployeeControl.ControlType=1 AND  EmployeeControl.EmployeeID='" & Session("gs_UserID") & "') "
            End If
            SQL = SQL & "AND (TransactionTable.IsLateFeeInvoice IS NULL OR TransactionTable.IsLateFeeInvoice = 0) "
            SQL = SQL & " GROUP BY TransactionTable.ProjectID "
            SQL = SQL & " ORDER BY TransactionTable.ProjectID; "

            If Not (dssrc.Tables("Transac") Is Nothing) Then        'will fail on first time, if not exit
                dssrc.Tables("Transac").Clear()
            End If

            With CDA
                .SelectCommand.CommandText = SQL
                .Fill(dssrc, "Transac")
            End With

            ' RootProjectRet sums PPRA per RootProjectID under the same conditions. The loop uses
            ' it both for a project that is itself a root and for a project's root.
            SQL = "SELECT TransactionTable.RootProjectID, Sum(TransactionTable.PPRA) AS RetAmtApplied "
            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                SQL = SQL & " FROM EmployeeControl INNER JOIN TransactionTable ON EmployeeControl.ControlID = TransactionTable.ProjectID  "
            Else
                SQL = SQL & " FROM TransactionTable "
            End If
            SQL = SQL & " WHERE (TransactionTable.InvRetainerAmtApplied <> 0) "
            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                SQL = SQL & " AND (EmployeeControl.ControlType=1 AND  EmployeeControl.EmployeeID='" & Session("gs_UserID") & "') "
            End If
            SQL = SQL & "AND (TransactionTable.IsLateFeeInvoice IS NULL OR TransactionTable.IsLateFeeInvoice = 0) "
            SQL = SQL & " GROUP BY TransactionTable.RootProjectID "
            SQL = SQL & " ORDER BY TransactionTable.RootProjectID; "

            If Not (dssrc.Tables("RootProjectRet") Is Nothing) Then        'will fail on first time, if not exit
                dssrc.Tables("RootProjectRet").Clear()
            End If

            With CDA
                .SelectCommand.CommandText = SQL
                .Fill(dssrc, "RootProjectRet")
            End With

            ' Transac2 sums CRA per client over every transaction with retainer applied. It has
            ' neither the employee-control join nor the late-fee exclusion.
            SQL = "SELECT TransactionTable.ClientID, Sum(TransactionTable.CRA) AS ClientRetAmtApplied "
            SQL = SQL & "FROM TransactionTable WHERE (TransactionTable.InvRetainerAmtApplied <> 0) "
            SQL = SQL & "GROUP BY TransactionTable.ClientID "
            SQL = SQL & "ORDER BY TransactionTable.ClientID; "

            If Not (dssrc.Tables("Transac2") Is Nothing) Then        'will fail on first time, if not exit
                dssrc.Tables("Transac2").Clear()
            End If

            With CDA
                .SelectCommand.CommandText = SQL
                .Fill(dssrc, "Transac2")
            End With

            ' ClientRetPaid sums, per client as ClientRetPayAmt, the retainer payments whose
            ' transaction is filed under the literal ProjectID '{CLIENT RETAINER}'. The loop
            ' matches on MaxOfClientID, the client taken from the Payment row.
            If UCase(Session("gs_DataProvider")).ToUpper = "SQL" Then
                SQL = "SELECT Max(CONVERT(VARCHAR(40),Payment.PayID)) AS MaxOfPayID, Max(Payment.ClientID) "
            Else
                SQL = "SELECT Max(Payment.PayID) AS MaxOfPayID, Max(Payment.ClientID) "
            End If
            SQL = SQL & "AS MaxOfClientID, Sum(Payment.PayAmt) AS ClientRetPayAmt "
            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                SQL = SQL & " FROM EmployeeControl INNER JOIN (Payment INNER JOIN TransactionTable ON Payment.PayID = TransactionTable.PayID)"
                SQL = SQL & " ON EmployeeControl.ControlID = TransactionTable.ProjectID  "
            Else
                SQL = SQL & " FROM Payment LEFT JOIN TransactionTable ON Payment.PayID = TransactionTable.PayID "
            End If
            SQL = SQL & "WHERE (((Payment.PayRetainer) = -1) AND TransactionTable.ProjectID = '{CLIENT RETAINER}') "
            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                SQL = SQL & " AND (EmployeeControl.ControlType=1 AND  EmployeeControl.EmployeeID='" & Session("gs_UserID") & "') "
            End If
            SQL = SQL & " GROUP BY TransactionTable.ClientID "
            SQL = SQL & " ORDER BY TransactionTable.ClientID;"

            If Not (dssrc.Tables("ClientRetPaid") Is Nothing) Then        'will fail on first time, if not exit
                dssrc.Tables("ClientRetPaid").Clear()
            End If

            With CDA
                .SelectCommand.CommandText = SQL
                .Fill(dssrc, "ClientRetPaid")
            End With

            ' Erase followed by ReDim without Preserve replaces every per-row array, so all slots
            ' start as Nothing. The checks of the form x = "" further down treat those slots as
            ' empty, since VB compares Nothing equal to "". Arrays missing from the Erase list are
            ' replaced by their ReDim all the same.
            Erase fs_Grp
            Erase fs_ProjID
            Erase fs_Description
            Erase fs_ConType
            Erase fs_ConAmt
            Erase fs_InvNum
            Erase fs_DueDate
            Erase fs_VenServiceAmt
            Erase fs_VenServiceTaxAmt
            Erase fs_VenExpAmt
            Erase fs_VenExpTaxAmt
            Erase fs_HasRules
            Erase fs_WUD
            Erase fs_ExpMarkup
            Erase fs_ClientRetAvail
            Erase fs_ParentProjectRetAvail
            Erase fs_ClientRetApplied
            Erase fs_PPRetApplied
            Erase fs_ParentProject
            Erase fs_RootProject
            Erase fs_ActualServiceAmt
            Erase fs_PONum
            Erase fs_Memo2
            Erase fs_TermID
            Erase fs_CurID
            Erase fs_AmtBilled
            Erase fs_AmtPaid
            Erase fs_AmtOwed
            Erase fs_Hrs
            Erase fs_AmtBillable
            Erase fs_Exp
            Erase fs_Retainer
            Erase fs_Discount
            Erase fs_AmtNextDue
            Erase fs_Bill
            Erase fs_Joint
            Erase fs_ClientID
            Erase fs_ProjMgr
            Erase fs_Row
            Erase fs_BillSched
            Erase fs_BSDCounter
            Erase fs_Memo
            Erase fs_RetPaid
            Erase fs_RetApply
            Erase fs_RetAvail
            Erase fs_ExtraAmount
            Erase fs_ExtraAmountBilledToDate
            Erase fs_ServiceAmt
            Erase fs_ExpAmt
            Erase fs_ServiceTaxAmt
            Erase fs_ExpTaxAmt
            Erase fs_ProjJointFlag
            Erase fs_InvDate
            Erase fs_CliConID
            Erase fs_MainServiceTax
            Erase fs_MainExpenseTax
            Erase fs_MainServiceTaxAmt
            Erase fs_MainExpenseTaxAmt
            Erase fs_PercentComplete
            Erase fs_ServiceAmtBilledtoDate
            Erase fs_ExpAmtBilledtoDate
            Erase fs_USEDWUD
            Erase fs_ServiceTaxAmtBilledtoDate
            Erase fs_MSTBilledToDate
            Erase fs_METBilledToDate
            Erase fs_ExpTaxAmtBilledToDate
            Erase fs_RetainageAmt
            Erase fs_retainageTillDate
            Erase fs_fixedFee
            Erase fs_fixedFeeToDate
            Erase fs_ProjectFixedFee
            Erase fs_MaxRetainageAmt
            Erase fs_ExcludeServiceLineTaxes
            Erase fs_ExcludeExpenseLineTaxes
            Erase fs_ExpensesPartOfContract
            Erase fs_SkipCustomInvoiceUpdate
            Erase fs_RetainagePayAmtToDate
            Erase fs_ExtraTaxAmount
            Erase fs_ExtraExpAmount
            Erase fs_ExtraExpTaxAmount
            Erase fs_ExtraTaxAmtBilledToDate
            Erase fs_ExtraExpAmountBilledToDate
            Erase fs_ExtraExpTaxAmtBilledToDate
            Erase gs_LinkTEAttachments
            Erase gs_LinkELAttachments
            Erase fs_ClassID
            Erase fs_ARAccountID
            Erase fs_IncomeAccountID

            m = 0
            ' m is the PTran row count, and ReDim(m) gives m + 1 slots. CNTR3 advances at most
            ' once per PTran row, so it stays at or below m - 1 and the last slot is spare.
            m = dssrc.Tables("PTran").Rows.Count
            ReDim fs_Grp(m)
            ReDim fs_ProjID(m)
            ReDim fs_Description(m)
            ReDim fs_ConType(m)
            ReDim fs_ConAmt(m)
            ReDim fs_InvNum(m)
            ReDim fs_DueDate(m)
            ReDim fs_VenServiceAmt(m)
            ReDim fs_VenServiceTaxAmt(m)
            ReDim fs_VenExpAmt(m)
            ReDim fs_VenExpTaxAmt(m)
            ReDim fs_HasRules(m)
            ReDim fs_WUD(m)
            ReDim fs_ExpMarkup(m)
            ReDim fs_ClientRetAvail(m)
            ReDim fs_ClientRetApplied(m)
            ReDim fs_ActualServiceAmt(m)
            ReDim fs_PONum(m)
            ReDim fs_Memo2(m)
            ReDim fs_TermID(m)
            ReDim fs_CurID(m)
            ReDim fs_AmtBilled(m)
            ReDim fs_AmtPaid(m)
            ReDim fs_AmtOwed(m)
            ReDim fs_Hrs(m)
            ReDim fs_AmtBillable(m)
            ReDim fs_Exp(m)
            ReDim fs_Retainer(m)
            ReDim fs_Discount(m)
            ReDim fs_AmtNextDue(m)
            ReDim fs_Bill(m)
            ReDim fs_Joint(m)
            ReDim fs_ClientID(m)
            ReDim fs_ParentProject(m)
            ReDim fs_RootProject(m)
            ReDim fs_PPRetApplied(m)
            ReDim fs_ParentProjectRetAvail(m)
            ReDim fs_PhaseDescription(m)
            ReDim fs_ProjectStatus(m)
            ReDim fs_ClassID(m)
            ReDim fs_ARAccountID(m)
            ReDim fs_IncomeAccountID(m)
            ReDim fs_ProjMgr(m)
            ReDim fs_Row(m)
            ReDim fs_BillSched(m)
            ReDim fs_BSDCounter(m)
            ReDim fs_Memo(m)
            ReDim fs_RetPaid(m)
            ReDim fs_RetApply(m)
            ReDim fs_RetAvail(m)
            ReDim fs_ExtraAmount(m)
            ReDim fs_ExtraAmountBilledToDate(m)
            ReDim fs_ServiceAmt(m)
            ReDim fs_ExpAmt(m)
            ReDim fs_ServiceTaxAmt(m)
            ReDim fs_ExpTaxAmt(m)
            ReDim fs_ProjJointFlag(m)
            ReDim fs_InvDate(m)
            ReDim fs_CliConID(m)
            ReDim fs_MainServiceTax(m)
            ReDim fs_MainExpenseTax(m)
            ReDim fs_MainServiceTaxAmt(m)
            ReDim fs_MainExpenseTaxAmt(m)
            ReDim fs_PercentComplete(m)
            ReDim fs_TotalLabour(m)
            ReDim fs_TotalExpense(m)
            ReDim fs_ServiceAmtBilledtoDate(m)
            ReDim fs_ServiceTaxAmtBilledtoDate(m)
            ReDim fs_MSTBilledToDate(m)
            ReDim fs_METBilledToDate(m)
            ReDim fs_ExpAmtBilledtoDate(m)
            ReDim fs_ExpTaxAmtBilledToDate(m)
            ReDim fs_USEDWUD(m)
            ReDim fs_RetainageAmt(m)
            ReDim fs_retainageTillDate(m)
            ReDim fs_MaxRetainageAmt(m)
            ReDim fs_fixedFee(m)
            ReDim fs_fixedFeeToDate(m)
            ReDim fs_ProjectFixedFee(m)
            ReDim fs_ExcludeServiceLineTaxes(m)
            ReDim fs_ExcludeExpenseLineTaxes(m)
            ReDim fs_ExpensesPartOfContract(m)
            ReDim fs_SkipCustomInvoiceUpdate(m)
            ReDim fs_RetainagePayAmtToDate(m)
            ReDim fs_ExtraTaxAmount(m)
            ReDim fs_ExtraExpAmount(m)
            ReDim fs_ExtraExpTaxAmount(m)
            ReDim fs_ExtraTaxAmtBilledToDate(m)
            ReDim fs_ExtraExpAmountBilledToDate(m)
            ReDim fs_ExtraExpTaxAmtBilledToDate(m)
            ReDim gs_LinkTEAttachments(m)
            ReDim gs_LinkELAttachments(m)

            TEPerc = ""
            ELPerc = ""

            Dim FromDate As String, ToDate As String
            Dim StrAmt As String
            Dim RecurPerc As Decimal
            Dim TempUpdated As Integer
            Dim RowCount As Int32
            Dim temp As Double
            Dim tServServAmt As Decimal
            Dim tExpServAmt As Decimal
            Dim tMSTAmt As String
            Dim tMETAmt As String
            Dim tempStrict As Boolean
            ' CNTR3 is the compacted row index. It starts at -1 and moves up once for each project
            ' that qualifies. It steps back when a qualifying row falls below the minimum bill, so
            ' the next project reuses that slot. CNTR walks every PTran row.
            CNTR3 = -1
            RowCount = dssrc.Tables("PTran").Rows.Count
            k = 0
            For CNTR = 0 To RowCount - 1   'Display all Projects
                ' DO_IT_ANYWAY records whether this project has already taken a slot. This way the
                ' PTE, PEL and schedule checks increment CNTR3 at most once between them.
                DO_IT_ANYWAY = False
                With dssrc.Tables("PTran")
                    ' FromDate holds the project ID and ToDate the client ID. Both serve, with
                    ' quotes doubled, as keys in the DataTable.Select lookups below.
                    FromDate = .Rows(CNTR).Item("ProjID") & "" 'Projects
                    ToDate = .Rows(CNTR).Item("ClientID") & "" 'Clients
                    ' A SelectionFlag of -1, kept in TempUpdated, keeps the project in the review
                    ' even when its next-due amount is below the minimum bill. A null flag counts
                    ' as 0.
                    If Not IsDBNull(.Rows(CNTR).Item("SelectionFlag")) Then 'Projects
                        TempUpdated = CInt(.Rows(CNTR).Item("SelectionFlag") & "") '  Projects
                    Else
                        TempUpdated = 0
                    End If
                    If Not IsDBNull(.Rows(CNTR).Item("FixedFeeAmtBilledtoDate")) Then
                        ' txtFixedFee is overwritten for every project with a non-null fixed fee
                        ' to date. After the loop it shows the value from the last such row, or
                        ' from a later Recurring + Hourly assignment.
                        txtFixedFee.Text = (.Rows(CNTR).Item("FixedFeeAmtBilledtoDate")).ToString
                    End If
                    If dssrc.Tables("PTE").Rows.Count > 0 Then
                        ' A PTE match means the project has marked time in the range, so it takes
                        ' the next slot. Amounts are formatted to DecimalPlacesForAmounts here and
                        ' converted back with CDec where they are combined.
                        row = dssrc.Tables("PTE").Select("ProjectID = '" & Replace(FromDate, "'", "''") & "'")
                        If row.Length > 0 Then
                            DO_IT_ANYWAY = True
                            CNTR3 = CNTR3 + 1
                            If Not IsDBNull(row(0).Item("AmtBillable")) Then  'Projects
                                fs_AmtBillable(CNTR3) = FormatNumber(row(0).Item("AmtBillable"), System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                            Else
                                fs_AmtBillable(CNTR3) = "0"
                            End If

                            If Not IsDBNull(row(0).Item("Hrs")) Then  'Projects
                                fs_Hrs(CNTR3) = row(0).Item("Hrs")
                            Else
                                fs_Hrs(CNTR3) = "0"
                            End If

                            If Not IsDBNull(row(0).Item("ServiceAmt")) Then  'Projects
                                fs_ServiceAmt(CNTR3) = FormatNumber(row(0).Item("ServiceAmt"), System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                                fs_ActualServiceAmt(CNTR3) = fs_ServiceAmt(CNTR3)
                            Else
                                fs_ServiceAmt(CNTR3) = "0"
                                fs_ActualServiceAmt(CNTR3) = "0"
                            End If

                            ' Every new slot starts with WUD and expense markup at 1. Only the
                            ' recurring and schedule branches replace WUD with a ratio.
                            fs_WUD(CNTR3) = "1"
                            fs_ExpMarkup(CNTR3) = "1"
                            If Not IsDBNull(row(0).Item("AvgofWUD")) Then  'Projects,,,,
                                ' An average WUD other than 1 means at least one entry carries a
                                ' different factor. fs_USEDWUD then gets "-1", and the value is
                                ' mirrored into ViewState under a per-row key for later postbacks.
                                If row(0).Item("AvgofWUD") <> 1 Then fs_USEDWUD(CNTR3) = "-1" : ViewState("fs_USEDWUD" & CNTR3) = "-1" Else fs_USEDWUD(CNTR3) = "0" : ViewState("fs_USEDWUD" & CNTR3) = "0"
                            Else
                                fs_USEDWUD(CNTR3) = "0"
                                ViewState("fs_USEDWUD" & CNTR3) = "0"
                            End If

                            If Not IsDBNull(row(0).Item("ExtraAmount")) Then  'Projects
                                fs_ExtraAmount(CNTR3) = row(0).Item("ExtraAmount")
                            Else
                                fs_ExtraAmount(CNTR3) = "0"
                            End If

                            If Not IsDBNull(row(0).Item("ExtraTaxAmount")) Then  'Projects
                                fs_ExtraTaxAmount(CNTR3) = row(0).Item("ExtraTaxAmount")
                            Else
                                fs_ExtraTaxAmount(CNTR3) = "0"
                            End If
                            ' Service tax is the difference of the two sums: AmtBillable 1050
                            ' minus ServiceAmt 1000 gives 50. The recurring and schedule branches
                            ' later use this tax-to-service ratio.
                            fs_ServiceTaxAmt(CNTR3) = CDec(fs_AmtBillable(CNTR3)) - CDec(fs_ServiceAmt(CNTR3))
                        End If
                    End If
                    If dssrc.Tables("PEL").Rows.Count <> 0 Then
                        ' A project without marked time can still take a slot through its
                        ' expenses. If PTE already gave it one, the expense values go into that
                        ' same slot.
                        row = dssrc.Tables("PEL").Select("ProjectID = '" & Replace(FromDate, "'", "''") & "'")
                        If row.Length > 0 Then
                            If DO_IT_ANYWAY = False Then
                                CNTR3 = CNTR3 + 1
                                DO_IT_ANYWAY = True
                            End If
                            If Not IsDBNull(row(0).Item("Exp")) Then
                                fs_Exp(CNTR3) = row(0).Item("Exp")
                            Else
                                fs_Exp(CNTR3) = "0"
                            End If

                            If Not IsDBNull(row(0).Item("ExpAmt")) Then  'Projects
                                fs_ExpAmt(CNTR3) = row(0).Item("ExpAmt")
                            Else
                                fs_ExpAmt(CNTR3) = "0"
                            End If

                            If Not IsDBNull(row(0).Item("ExtraExpAmount")) Then
                                fs_ExtraExpAmount(CNTR3) = row(0).Item("ExtraExpAmount")
                            Else
                                fs_ExtraExpAmount(CNTR3) = "0"
                            End If

                            If Not IsDBNull(row(0).Item("ExtraExpTaxAmount")) Then
                                fs_ExtraExpTaxAmount(CNTR3) = row(0).Item("ExtraExpTaxAmount")
                            Else
                                fs_ExtraExpTaxAmount(CNTR3) = "0"
                            End If

                            ' Expense tax is likewise Exp minus ExpAmt, e.g. 110 - 100 = 10.
                            fs_ExpTaxAmt(CNTR3) = CDec(fs_Exp(CNTR3)) - CDec(fs_ExpAmt(CNTR3))
                        End If
                    End If

                    'BEGIN ADD
                    If dssrc.Tables("VTE").Rows.Count > 0 Then
                        row = dssrc.Tables("VTE").Select("ProjectID = '" & Replace(FromDate, "'", "''") & "'")
                        If row.Length > 0 Then
                            If Not IsDBNull(row(0).Item("VenAmtBillable")) Then
                                If Not IsDBNull(row(0).Item("VenServiceAmt")) Then
                                    fs_VenServiceAmt(CNTR3) = FormatNumber(row(0).Item("VenServiceAmt"), System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                                    ' VenServiceTaxAmt is the formatted VenAmtBillable minus
                                    ' VenServiceAmt. A null in either column leaves both values at
                                    ' "0".
                                    fs_VenServiceTaxAmt(CNTR3) = FormatNumber(row(0).Item("VenAmtBillable"), System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")) - row(0).Item("VenServiceAmt")
                                Else
                                    fs_VenServiceAmt(CNTR3) = "0"
                                    fs_VenServiceTaxAmt(CNTR3) = "0"
                                End If
                            Else
                                fs_VenServiceAmt(CNTR3) = "0"
                                fs_VenServiceTaxAmt(CNTR3) = "0"
                            End If
                        End If
                    End If
                    'END ADD

                    'BEGIN ADD
                    If dssrc.Tables("VEL").Rows.Count <> 0 Then
                        row = dssrc.Tables("VEL").Select("ProjectID = '" & Replace(FromDate, "'", "''") & "'")
                        If row.Length > 0 Then
                            If Not IsDBNull(row(0).Item("VenExp")) Then
                                If Not IsDBNull(row(0).Item("VenExpAmt")) Then
                                    fs_VenExpAmt(CNTR3) = row(0).Item("VenExpAmt")
                                    ' VenExpTaxAmt is VenExp minus VenExpAmt, unrounded as the VEL
                                    ' query delivers them.
                                    fs_VenExpTaxAmt(CNTR3) = row(0).Item("VenExp") - row(0).Item("VenExpAmt")
                                Else
                                    fs_VenExpAmt(CNTR3) = "0"
                                    fs_VenExpTaxAmt(CNTR3) = "0"
                                End If
                            Else
                                fs_VenExpAmt(CNTR3) = "0"
                                fs_VenExpTaxAmt(CNTR3) = "0"
                            End If
                        End If
                    End If
                    '  END ADD

                    'BEGIN MODIFIED FOR FS0061
                    SQL = "SELECT COUNT(*) FROM BillingScheduleDetail "
                    SQL = SQL & "WHERE ((BSDStatus Is Null) OR (BSDStatus ='N') OR (BSDStatus ='L')) AND "
                    SQL = SQL & "(ProjectID='" & FromDate.Replace("'", "''") & "')"
                    StrAmt = gf_ExecuteQueryScalar(SQL, Session("cnGlobal"))
                    If StrAmt <> "" And StrAmt <> "0" Then
                        SQL = "SELECT Count(*) FROM BillingScheduleDetail "
                        SQL = SQL & "WHERE ((BSDStatus Is Null) OR (BSDStatus ='N') OR (BSDStatus ='L')) AND "
                        SQL = SQL & "(ProjectID='" & FromDate.Replace("'", "''") & "') AND "
                        If UCase(Session("gs_DataProvider")) = "SQL" Then
                            SQL = SQL & "(BSDDate <= '" & MakeUSDATE(Today, False) & "')"
                        Else
                            SQL = SQL & "(BSDDate <= #" & MakeUSDATE(Today, False) & "#)"
                        End If
                        StrAmt = gf_ExecuteQueryScalar(SQL, Session("cnGlobal"))
                        If StrAmt <> "" And StrAmt <> "0" Then
                            If DO_IT_ANYWAY = False Then
                                DO_IT_ANYWAY = True
                                CNTR3 = CNTR3 + 1
                            End If
                        End If
                    End If
                    'END MODIFIED FOR FS0061
                    If DO_IT_ANYWAY = True Then
                        ' From here the slot is filled, whichever check made it qualify. Amounts
                        ' never set, or empty, become "0" before they enter the arithmetic below.
                        If fs_AmtBillable(CNTR3) = "" Then fs_AmtBillable(CNTR3) = "0"
                        If fs_Hrs(CNTR3) = "" Then fs_Hrs(CNTR3) = "0"
                        If fs_Exp(CNTR3) = "" Then fs_Exp(CNTR3) = "0"
                        If fs_ExtraAmount(CNTR3) = "" Then fs_ExtraAmount(CNTR3) = "0"
                        If fs_ExtraAmountBilledToDate(CNTR3) = "" Then fs_ExtraAmountBilledToDate(CNTR3) = "0"
                        If fs_ExtraTaxAmtBilledToDate(CNTR3) = "" Then fs_ExtraTaxAmtBilledToDate(CNTR3) = "0"
                        If fs_ExtraExpAmountBilledToDate(CNTR3) = "" Then fs_ExtraExpAmountBilledToDate(CNTR3) = "0"
                        If fs_ExtraExpTaxAmtBilledToDate(CNTR3) = "" Then fs_ExtraExpTaxAmtBilledToDate(CNTR3) = "0"
                        If fs_ServiceAmt(CNTR3) = "" Then fs_ServiceAmt(CNTR3) = "0"
                        If fs_ServiceTaxAmt(CNTR3) = "" Then fs_ServiceTaxAmt(CNTR3) = "0"
                        If fs_ActualServiceAmt(CNTR3) = "" Then fs_ActualServiceAmt(CNTR3) = "0"
                        If fs_VenServiceAmt(CNTR3) = "" Then fs_VenServiceAmt(CNTR3) = "0"
                        If fs_VenServiceTaxAmt(CNTR3) = "" Then fs_VenServiceTaxAmt(CNTR3) = "0"
                        If fs_VenExpAmt(CNTR3) = "" Then fs_VenExpAmt(CNTR3) = "0"
                        If fs_VenExpTaxAmt(CNTR3) = "" Then fs_VenExpTaxAmt(CNTR3) = "0"
                        If fs_ExpAmt(CNTR3) = "" Then fs_ExpAmt(CNTR3) = "0"
                        If fs_ExpTaxAmt(CNTR3) = "" Then fs_ExpTaxAmt(CNTR3) = "0"
                        If Trim(fs_RetPaid(CNTR3)) = "" Then fs_RetPaid(CNTR3) = "0"
                        If Trim(fs_RetApply(CNTR3)) = "" Then fs_RetApply(CNTR3) = "0"
                        If fs_ExtraTaxAmount(CNTR3) = "" Then fs_ExtraTaxAmount(CNTR3) = "0"
                        If fs_ExtraExpAmount(CNTR3) = "" Then fs_ExtraExpAmount(CNTR3) = "0"
                        If fs_ExtraExpTaxAmount(CNTR3) = "" Then fs_ExtraExpTaxAmount(CNTR3) = "0"
                        ' HasRules starts at "0". The recurring and schedule branches set it to
                        ' "-1", which exempts the row from the minimum-bill cut and from
                        ' PrintAmtPercent.
                        fs_HasRules(CNTR3) = "0"
                        fs_WUD(CNTR3) = "1"
                        'GET RETAINER AMOUNT
                        If dssrc.Tables("Pay").Rows.Count <> 0 Then
                            ' The retainer paid on this project comes from Pay. When Pay is empty,
                            ' fs_RetPaid keeps the "0" set above.
                            row = dssrc.Tables("Pay").Select("ProjectID = '" & Replace(FromDate, "'", "''") & "'")
                            If row.Length > 0 Then
                                If Not IsDBNull(row(0).Item("RetPayAmt")) Then  'Projects
                                    fs_RetPaid(CNTR3) = row(0).Item("RetPayAmt")
                                Else
                                    fs_RetPaid(CNTR3) = "0"
                                End If
                            Else
                                fs_RetPaid(CNTR3) = "0"
                            End If
                        End If

                        'GET AMOUNT OF RETAINER APPLIED
                        If dssrc.Tables("Transac").Rows.Count <> 0 Then
                            ' The retainer already applied on this project's own invoices is the
                            ' sum of PRA.
                            row = dssrc.Tables("Transac").Select("ProjectID = '" & Replace(FromDate, "'", "''") & "'")
                            If row.Length > 0 Then
                                If Not IsDBNull(row(0).Item("RetAmtApplied")) Then
                                    fs_RetApply(CNTR3) = row(0).Item("RetAmtApplied")
                                Else
                                    fs_RetApply(CNTR3) = "0"
                                End If
                            Else
                                fs_RetApply(CNTR3) = "0"
                            End If
                        End If
                        'get amount of retainer applied on root project
                        FromClientID = gf_GetGrandParentOfProject(FromDate)
                        If dssrc.Tables("RootProjectRet").Rows.Count <> 0 Then
                            ' PPRA applied on invoices rooted at this project is added to the
                            ' project's applied retainer, so PRA 300 plus PPRA 200 gives 500.
                            row = dssrc.Tables("RootProjectRet").Select("RootProjectID = '" & Replace(FromDate, "'", "''") & "'")
                            If row.Length > 0 Then
                                If Not IsDBNull(row(0).Item("RetAmtApplied")) Then
                                    fs_RetApply(CNTR3) = CDbl(fs_RetApply(CNTR3)) + row(0).Item("RetAmtApplied")
                                End If
                            End If
                        End If

                        'GET CLIENT RETAINER APPLIED
                        If dssrc.Tables("Transac2").Rows.Count <> 0 Then
                            ' The client retainer applied is looked up by the project's client ID
                            ' (ToDate). It serves as an intermediate value for the available
                            ' amount below.
                            row = dssrc.Tables("Transac2").Select("ClientID = '" & Replace(ToDate, "'", "''") & "'")
                            If row.Length > 0 Then
                                If Not IsDBNull(row(0).Item("ClientRetAmtApplied")) Then
                                    fs_ClientRetApplied(CNTR3) = row(0).Item("ClientRetAmtApplied")
                                Else
                                    fs_ClientRetApplied(CNTR3) = "0"
                                End If
                            Else
                                fs_ClientRetApplied(CNTR3) = "0"
                            End If
                        End If

                        'GET CLIENT RETAINER PAID AMOUNT
                        If dssrc.Tables("ClientRetPaid").Rows.Count <> 0 Then
                            row = dssrc.Tables("ClientRetPaid").Select("MaxOfClientID = '" & Replace(ToDate, "'", "''") & "'")
                            If row.Length > 0 Then
                                If Not IsDBNull(row(0).Item("ClientRetPayAmt")) Then
                                    ' Client retainer still available is paid minus applied, e.g.
                                    ' 1000 - 400 = 600. The value is also kept in Session under a
                                    ' per-row key for later postbacks.
                                    fs_ClientRetAvail(CNTR3) = row(0).Item("ClientRetPayAmt") - CDec(fs_ClientRetApplied(CNTR3))
                                    Session("fs_ClientRetAvail" & CNTR3) = fs_ClientRetAvail(CNTR3)
                                Else
                                    fs_ClientRetAvail(CNTR3) = "0"
                                    Session("fs_ClientRetAvail" & CNTR3) = "0"
                                End If
                            Else
                                fs_ClientRetAvail(CNTR3) = "0"
                                Session("fs_ClientRetAvail" & CNTR3) = "0"
                            End If
                        End If
                        'END CLIENT RETAINER

                        'get project's retainer amount
                        If dssrc.Tables("RootProjectRet").Rows.Count <> 0 Then
                            ' The parent retainer applied for the root is the PPRA on invoices
                            ' rooted there plus the root's own PRA from Transac.
                            row = dssrc.Tables("RootProjectRet").Select("RootProjectID = '" & Replace(FromClientID, "'", "''") & "'")
                            If row.Length > 0 Then
                                If Not IsDBNull(row(0).Item("RetAmtApplied")) Then
                                    fs_PPRetApplied(CNTR3) = row(0).Item("RetAmtApplied")
                                Else
                                    fs_PPRetApplied(CNTR3) = "0"
                                End If
                            Else
                                fs_PPRetApplied(CNTR3) = "0"
                            End If
                        End If


                        If dssrc.Tables("Transac").Rows.Count <> 0 Then
                            row = dssrc.Tables("Transac").Select("ProjectID = '" & Replace(FromClientID, "'", "''") & "'")
                            If row.Length > 0 Then
                                If Not IsDBNull(row(0).Item("RetAmtApplied")) Then
                                    fs_PPRetApplied(CNTR3) += row(0).Item("RetAmtApplied")
                                End If
                            End If
                        End If
                        If dssrc.Tables("Pay").Rows.Count <> 0 Then
                            ' Parent-project availability is computed only when the project is not
                            ' its own root. It takes the Pay row of the ID returned for the root
                            ' and subtracts what has been applied, e.g. 800 paid - 300 applied =
                            ' 500.
                            If FromDate <> FromClientID Then
                                row = dssrc.Tables("Pay").Select("ProjectID = '" & Replace(gf_GetGrandParentOfProject(FromClientID), "'", "''") & "'")
                                If row.Length > 0 Then
                                    If Not IsDBNull(row(0).Item("RetPayAmt")) Then  'Projects
                                        fs_ParentProjectRetAvail(CNTR3) = row(0).Item("RetPayAmt") - CDec(fs_PPRetApplied(CNTR3))
                                    Else
                                        fs_ParentProjectRetAvail(CNTR3) = "0"
                                    End If
                                Else
                                    fs_ParentProjectRetAvail(CNTR3) = "0"
                                End If
                            End If
                        End If

                        ' The applied client and parent amounts above served only to compute
                        ' availability. They are reset here, together with their Session copies
                        ' and the row's Session retainer. Only the schedule branch fills them
                        ' again.
                        fs_ClientRetApplied(CNTR3) = "0"
                        fs_PPRetApplied(CNTR3) = "0"
                        Session("fs_Retainer" & CNTR3) = "0"
                        Session("fs_PPRetApplied" & CNTR3) = "0"
                        Session("fs_ClientRetApplied" & CNTR3) = "0"


                        fs_Grp(CNTR3) = ""
                        ' Project attributes are copied from the PTran row. Text fields use & "",
                        ' so a DBNull becomes an empty string.
                        fs_ProjID(CNTR3) = .Rows(CNTR).Item("ProjID") & "" 'Projects
                        fs_Description(CNTR3) = .Rows(CNTR).Item("Description") & "" 'Projects
                        fs_ConType(CNTR3) = .Rows(CNTR).Item("ConType") & "" 'Projects
                        If Not IsDBNull(.Rows(CNTR).Item("TermID")) Then  'TransactionTable
                            fs_TermID(CNTR3) = Convert.ToString(.Rows(CNTR).Item("TermID"))
                        End If
                        If Not IsDBNull(.Rows(CNTR).Item("CurrencyID")) Then  'TransactionTable
                            fs_CurID(CNTR3) = Convert.ToString(.Rows(CNTR).Item("CurrencyID"))
                        End If

                        fs_PONum(CNTR3) = .Rows(CNTR).Item("ProjectPONum") & "" 'Projects
                        If IsDBNull(.Rows(CNTR).Item("DueDate")) Then
                            fs_DueDate(CNTR3) = "" 'Projects
                        Else
                            fs_DueDate(CNTR3) = Format(.Rows(CNTR).Item("DueDate"), "Short Date") 'Projects
                        End If
                        fs_ProjJointFlag(CNTR3) = .Rows(CNTR).Item("Joint_Invoice") 'Projects
                        fs_PercentComplete(CNTR3) = .Rows(CNTR).Item("PercentComplete") & "" 'Projects
                        If fs_PercentComplete(CNTR3) = "" Then fs_PercentComplete(CNTR3) = "0"
                        fs_MainServiceTax(CNTR3) = .Rows(CNTR).Item("MainServiceTax") & "" 'Projects
                        If fs_MainServiceTax(CNTR3) = "" Then fs_MainServiceTax(CNTR3) = "0"
                        fs_MainExpenseTax(CNTR3) = .Rows(CNTR).Item("MainExpenseTax") & "" 'Projects
                        If fs_MainExpenseTax(CNTR3) = "" Then fs_MainExpenseTax(CNTR3) = "0"
                        If Not IsDBNull(.Rows(CNTR).Item("ConAmt")) Then  'TransactionTable
                            fs_ConAmt(CNTR3) = .Rows(CNTR).Item("ConAmt")
                        Else
                            fs_ConAmt(CNTR3) = "0"
                        End If


                        If Not IsDBNull(.Rows(CNTR).Item("AmtBilled")) Then  'TransactionTable
                            fs_AmtBilled(CNTR3) = CDec(.Rows(CNTR).Item("AmtBilled"))
                        Else
                            fs_AmtBilled(CNTR3) = "0"
                        End If
                        If Not IsDBNull(.Rows(CNTR).Item("AmtPaid")) Then  'TransactionTable
                            fs_AmtPaid(CNTR3) = CDec(.Rows(CNTR).Item("AmtPaid"))
                        Else
                            fs_AmtPaid(CNTR3) = "0"
                        End If
                        ' A null AmtOwed, as on a project without transactions, is recomputed as
                        ' AmtBilled minus AmtPaid. Any owed value within a cent of zero is shown
                        ' as "0", so 0.004 becomes "0".
                        If Not IsDBNull(.Rows(CNTR).Item("AmtOwed")) Then  'TransactionTable
                            If Math.Abs(CDbl(.Rows(CNTR).Item("AmtOwed"))) < 0.01 Then

                                fs_AmtOwed(CNTR3) = "0"

                            Else

                                fs_AmtOwed(CNTR3) = CDec(.Rows(CNTR).Item("AmtOwed"))

                            End If
                        Else
                            fs_AmtOwed(CNTR3) = CDec(fs_AmtBilled(CNTR3)) - CDec(fs_AmtPaid(CNTR3))
                            If Math.Abs(CDbl(fs_AmtOwed(CNTR3))) < 0.01 Then
                                fs_AmtOwed(CNTR3) = "0"
                            End If
                        End If
                        If Not IsDBNull(.Rows(CNTR).Item("ServiceAmtBilledtoDate")) Then  'TransactionTable
                            fs_ServiceAmtBilledtoDate(CNTR3) = CDec(.Rows(CNTR).Item("ServiceAmtBilledtoDate"))
                        Else
                            fs_ServiceAmtBilledtoDate(CNTR3) = "0"
                        End If
                        If Not IsDBNull(.Rows(CNTR).Item("ExpAmtBilledtoDate")) Then  'TransactionTable
                            fs_ExpAmtBilledtoDate(CNTR3) = CDec(.Rows(CNTR).Item("ExpAmtBilledtoDate"))
                        Else
                            fs_ExpAmtBilledtoDate(CNTR3) = "0"
                        End If

                        ' Each billed-to-date amount falls back to "0" when the project has no
                        ' transactions.
                        If Not IsDBNull(.Rows(CNTR).Item("FixedFeeAmtBilledtoDate")) Then
                            fs_fixedFeeToDate(CNTR3) = CDec(.Rows(CNTR).Item("FixedFeeAmtBilledtoDate"))
                        Else
                            fs_fixedFeeToDate(CNTR3) = "0"
                        End If

                        If Not IsDBNull(.Rows(CNTR).Item("ExtraAmountBilledtoDate")) Then
                            fs_ExtraAmountBilledToDate(CNTR3) = CDec(.Rows(CNTR).Item("ExtraAmountBilledtoDate"))
                        Else
                            fs_ExtraAmountBilledToDate(CNTR3) = "0"
                        End If
                        If Not IsDBNull(.Rows(CNTR).Item("ExtraTaxAmtBilledtoDate")) Then
                            fs_ExtraTaxAmtBilledToDate(CNTR3) = CDec(.Rows(CNTR).Item("ExtraTaxAmtBilledtoDate"))
                        Else
                            fs_ExtraTaxAmtBilledToDate(CNTR3) = "0"
                        End If

                        If Not IsDBNull(.Rows(CNTR).Item("ExtraExpAmountBilledtoDate")) Then  'TransactionTable
                            fs_ExtraExpAmountBilledToDate(CNTR3) = CDec(.Rows(CNTR).Item("ExtraExpAmountBilledtoDate"))
                        Else
                            fs_ExtraExpAmountBilledToDate(CNTR3) = "0"
                        End If
                        If Not IsDBNull(.Rows(CNTR).Item("ExtraExpTaxAmtBilledtoDate")) Then  'TransactionTable
                            fs_ExtraExpTaxAmtBilledToDate(CNTR3) = CDec(.Rows(CNTR).Item("ExtraExpTaxAmtBilledtoDate"))
                        Else
                            fs_ExtraExpTaxAmtBilledToDate(CNTR3) = "0"
                        End If

                        If Not IsDBNull(.Rows(CNTR).Item("ServiceTaxAmtBilledtoDate")) Then  'TransactionTable
                            fs_ServiceTaxAmtBilledtoDate(CNTR3) = CDec(.Rows(CNTR).Item("ServiceTaxAmtBilledtoDate"))
                        Else
                            fs_ServiceTaxAmtBilledtoDate(CNTR3) = "0"
                        End If

                        If Not IsDBNull(.Rows(CNTR).Item("MSTBilledToDate")) Then  'TransactionTable
                            fs_MSTBilledToDate(CNTR3) = CDec(.Rows(CNTR).Item("MSTBilledToDate"))
                        Else
                            fs_MSTBilledToDate(CNTR3) = "0"
                        End If

                        If Not IsDBNull(.Rows(CNTR).Item("METBilledToDate")) Then  'TransactionTable
                            fs_METBilledToDate(CNTR3) = CDec(.Rows(CNTR).Item("METBilledToDate"))
                        Else
                            fs_METBilledToDate(CNTR3) = "0"
                        End If

                        If Not IsDBNull(.Rows(CNTR).Item("ExpTaxAmtBilledToDate")) Then  'TransactionTable
                            fs_ExpTaxAmtBilledToDate(CNTR3) = CDec(.Rows(CNTR).Item("ExpTaxAmtBilledToDate"))
                        Else
                            fs_ExpTaxAmtBilledToDate(CNTR3) = "0"
                        End If

                        If Not IsDBNull(.Rows(CNTR).Item("RetainagePayAmtToDate")) Then  'TransactionTable
                            fs_RetainagePayAmtToDate(CNTR3) = CDec(.Rows(CNTR).Item("RetainagePayAmtToDate"))
                        Else
                            fs_RetainagePayAmtToDate(CNTR3) = "0"
                        End If


                        ' Retainer, discount, bill and joint start at "0" for each new row.
                        ' fs_Retainer changes only in the schedule branch.
                        fs_Retainer(CNTR3) = "0"  'TransactionTable
                        fs_Discount(CNTR3) = "0"  'TransactionTable
                        fs_Bill(CNTR3) = "0"  'TransactionTable
                        fs_Joint(CNTR3) = "0" 'TransactionTable
                        fs_ClientID(CNTR3) = .Rows(CNTR).Item("ClientID") & "" 'Projects
                        fs_ParentProject(CNTR3) = .Rows(CNTR).Item("ParentProject") & "" 'Projects
                        ' The root project is looked up again through gf_GetGrandParentOfProject.
                        ' It is the key for the parent-retainer dictionaries below.
                        fs_RootProject(CNTR3) = gf_GetGrandParentOfProject(.Rows(CNTR).Item("ProjID")) & ""
                        fs_PhaseDescription(CNTR3) = .Rows(CNTR).Item("PhaseDescription") & ""
                        fs_ProjectStatus(CNTR3) = .Rows(CNTR).Item("ProjectStatus") & ""
                        If .Rows(CNTR).Item("ClassID") Is DBNull.Value Then
                            fs_ClassID(CNTR3) = ""
                        Else
                            fs_ClassID(CNTR3) = .Rows(CNTR).Item("ClassID").ToString
                        End If

                        If .Rows(CNTR).Item("ARAccountID") Is DBNull.Value Then
                            ' Projects without their own accounts take ccARAccount and
                            ' ccDefaultIncomeAccount.
                            fs_ARAccountID(CNTR3) = ccARAccount
                        Else
                            fs_ARAccountID(CNTR3) = .Rows(CNTR).Item("ARAccountID").ToString
                        End If

                        If .Rows(CNTR).Item("IncomeAccountID") Is DBNull.Value Then
                            fs_IncomeAccountID(CNTR3) = ccDefaultIncomeAccount
                        Else
                            fs_IncomeAccountID(CNTR3) = .Rows(CNTR).Item("IncomeAccountID").ToString
                        End If

                        gs_LinkTEAttachments(CNTR3) = .Rows(CNTR).Item("LinkTEToInvoices") & ""
                        gs_LinkELAttachments(CNTR3) = .Rows(CNTR).Item("LinkELToInvoices") & ""
                        fs_CliConID(CNTR3) = .Rows(CNTR).Item("CliConID") & "" 'Projects
                        fs_ProjMgr(CNTR3) = .Rows(CNTR).Item("ProjMgr") & "" 'Projects
                        ' fs_Row keeps the slot index, so it matches CNTR3 for the row later
                        ' passed to fp_AddData.
                        fs_Row(CNTR3) = CNTR3
                        fs_Memo(CNTR3) = ""
                        ' Amounts recorded in the dictionaries for rows handled earlier in this
                        ' loop are taken off this row's client and root-project availability. For
                        ' example, client availability of 600 with 250 recorded for the same
                        ' client leaves 350.
                        If mRetainer.Count > 0 Then
                            If mRetainer.ContainsKey(fs_ClientID(CNTR3)) Then
                                fs_ClientRetAvail(CNTR3) = CDbl(fs_ClientRetAvail(CNTR3)) - CDbl(mRetainer(fs_ClientID(CNTR3)))
                            End If
                        End If

                        If mParentRetainer.Count > 0 Then
                            If mParentRetainer.ContainsKey(fs_RootProject(CNTR3)) Then
                                fs_ParentProjectRetAvail(CNTR3) = CDbl(fs_ParentProjectRetAvail(CNTR3)) - CDbl(mParentRetainer(fs_RootProject(CNTR3)))
                            End If
                        End If

                        If minParentRetainer.Count > 0 Then
                            If minParentRetainer.ContainsKey(fs_RootProject(CNTR3)) Then
                                fs_ParentProjectRetAvail(CNTR3) = CDbl(fs_ParentProjectRetAvail(CNTR3)) - CDbl(minParentRetainer(fs_RootProject(CNTR3)))
                            End If
                        End If

                        fs_Memo2(CNTR3) = ""
                        ' Project retainer available is paid minus applied, floored at 0. With
                        ' 1000 paid, 1200 applied gives 0, while 300 applied gives 700, less any
                        ' amount recorded in mParentRetainer under the project ID. The Session
                        ' copy is written only in the non-negative case.
                        If (CDbl(fs_RetPaid(CNTR3)) - CDbl(fs_RetApply(CNTR3))) < 0.0 Then
                            fs_RetAvail(CNTR3) = "0"
                        Else
                            fs_RetAvail(CNTR3) = CDbl(fs_RetPaid(CNTR3)) - CDbl(fs_RetApply(CNTR3))
                            If mParentRetainer.Count > 0 Then
                                If mParentRetainer.ContainsKey(fs_ProjID(CNTR3)) Then
                                    fs_RetAvail(CNTR3) = CDbl(fs_RetAvail(CNTR3)) - CDbl(mParentRetainer(fs_ProjID(CNTR3)))
                                End If
                            End If
                            Session("fs_RetAvail" & CNTR3) = fs_RetAvail(CNTR3)
                        End If

                        ' When retainer payments exist, they are taken out of AmtPaid and AmtOwed
                        ' is recomputed. Billed 5000 and paid 3000, of which 1000 is retainer,
                        ' gives paid 2000 and owed 3000.
                        If fs_RetPaid(CNTR3) <> "0" Then
                            fs_AmtPaid(CNTR3) = CDbl(fs_AmtPaid(CNTR3)) - CDbl(fs_RetPaid(CNTR3))
                            fs_AmtOwed(CNTR3) = CDbl(fs_AmtBilled(CNTR3)) - CDbl(fs_AmtPaid(CNTR3))
                        End If
                        ' The default next-due amount is tax-inclusive billable time plus
                        ' tax-inclusive expenses, e.g. 1050 + 110 = 1160. The recurring, schedule
                        ' and tax steps below adjust it.
                        fs_AmtNextDue(CNTR3) = CDbl(fs_AmtBillable(CNTR3)) + CDbl(fs_Exp(CNTR3))

                        ' Recurring contract types replace the hourly service with the RecurrAmt
                        ' column. A non-null amount sets HasRules to "-1" even when it is 0, but
                        ' the recalculation runs only for a non-zero amount. The type names are
                        ' compared upper-cased.
                        If fs_ConType(CNTR3) <> "" Then               'Recurring Revenue
                            Select Case UCase(fs_ConType(CNTR3))
                                Case "RECURRING", "RECURRING WITH CAP", "RECURRING + EXPENSE", "RECURRING + HOURLY"
                                    If Not IsDBNull(.Rows(CNTR).Item("RecurrAmt")) Then  'Projects ,,, this actually grabs the Recurring Contract Amount.
                                        StrAmt = CStr(.Rows(CNTR).Item("RecurrAmt"))
                                        fs_HasRules(CNTR3) = "-1"
                                    Else
                                        StrAmt = ""
                                    End If
                                    If StrAmt <> "" And StrAmt <> "0" Then
                                        ' RecurPerc is the existing service tax rate, e.g. 50 /
                                        ' 1000 = 0.05. The recurring amount is treated as
                                        ' tax-inclusive and split with that rate, so 2100 / 1.05
                                        ' gives service 2000 and tax 100.
                                        If CDec(fs_ServiceTaxAmt(CNTR3)) = 0 Then
                                            RecurPerc = 0
                                        Else
                                            RecurPerc = CDec(fs_ServiceTaxAmt(CNTR3)) / CDec(fs_ServiceAmt(CNTR3))
                                        End If

                                        If fs_ConType(CNTR3).ToUpper <> "RECURRING + HOURLY" Then
                                            fs_ServiceAmt(CNTR3) = CDec(StrAmt) / (1 + RecurPerc)
                                            fs_ServiceTaxAmt(CNTR3) = CDec(StrAmt) - CDec(fs_ServiceAmt(CNTR3))
                                        End If

                                        ' Recurring + Expense bills the recurring amount plus
                                        ' expenses. Recurring + Hourly keeps the hourly split and
                                        ' adds the recurring amount on top: 2100 + 110 expenses +
                                        ' 1000 + 50 gives 3260, and 2100 is recorded as the fixed
                                        ' fee. The other recurring types bill exactly the
                                        ' recurring amount and carve expenses out of it, so 2100
                                        ' with 105 expenses leaves 1995, split into 1900 service
                                        ' and 95 tax.
                                        If fs_ConType(CNTR3).ToUpper = "RECURRING + EXPENSE" Then
                                            fs_AmtNextDue(CNTR3) = CDbl(StrAmt) + CDbl(fs_Exp(CNTR3))
                                        ElseIf fs_ConType(CNTR3).ToUpper = "RECURRING + HOURLY" Then
                                            fs_AmtNextDue(CNTR3) = CDbl(CStr(CDbl(StrAmt) + CDbl(fs_Exp(CNTR3)))) + CDbl(fs_ServiceAmt(CNTR3)) + CDbl(fs_ServiceTaxAmt(CNTR3))
                                            fs_ServiceAmt(CNTR3) = CDbl(fs_ServiceAmt(CNTR3)) + CDbl(StrAmt)
                                            fs_fixedFee(CNTR3) = CDbl(StrAmt)
                                            txtFixedFee.Text = fs_fixedFee(CNTR3).ToString
                                        Else
                                            fs_AmtNextDue(CNTR3) = StrAmt
                                            StrAmt = CDbl(StrAmt) - CDbl(fs_Exp(CNTR3))
                                            fs_ServiceAmt(CNTR3) = CDec(StrAmt) / (1 + RecurPerc)
                                            fs_ServiceTaxAmt(CNTR3) = CDec(StrAmt) - CDec(fs_ServiceAmt(CNTR3))
                                        End If
                                        ' Expenses larger than the recurring amount make the tax
                                        ' negative. The tax is then set to 0, and the service
                                        ' takes the whole remainder.
                                        If CDec(fs_ServiceTaxAmt(CNTR3)) < 0 Then
                                            fs_ServiceTaxAmt(CNTR3) = "0"
                                            fs_ServiceAmt(CNTR3) = CDec(StrAmt)
                                        End If

                                        ' WUD becomes adjusted service divided by actual service,
                                        ' e.g. 1900 / 2000 = 0.95. With skipWUDXtraTE set,
                                        ' extra-work amounts are removed from both sides first. A
                                        ' non-positive actual service, or any parse failure,
                                        ' leaves WUD at 1.
                                        Try
                                            If ViewState("skipWUDXtraTE") = True Then
                                                If Decimal.Parse(fs_ActualServiceAmt(CNTR3) - fs_ExtraAmount(CNTR3), System.Globalization.NumberStyles.Currency) > 0 Then fs_WUD(CNTR3) = CDbl(Decimal.Parse(fs_ServiceAmt(CNTR3) - fs_ExtraAmount(CNTR3), System.Globalization.NumberStyles.Currency) / Decimal.Parse((fs_ActualServiceAmt(CNTR3) - fs_ExtraAmount(CNTR3)), System.Globalization.NumberStyles.Currency)).ToString Else fs_WUD(CNTR3) = "1"
                                            Else
                                                If Decimal.Parse(fs_ActualServiceAmt(CNTR3), System.Globalization.NumberStyles.Currency) > 0 Then fs_WUD(CNTR3) = CDbl(Decimal.Parse(fs_ServiceAmt(CNTR3), System.Globalization.NumberStyles.Currency) / Decimal.Parse(fs_ActualServiceAmt(CNTR3), System.Globalization.NumberStyles.Currency)).ToString Else fs_WUD(CNTR3) = "1"
                                            End If
                                        Catch ex As Exception
                                            fs_WUD(CNTR3) = "1"
                                        End Try

                                        fs_ExpMarkup(CNTR3) = "1"
                                    End If
                            End Select
                        End If

                        ' The three project flags are compared with True after CDbl. VB converts
                        ' True to -1, so only a stored -1 sets a flag, and a stored 1 does not. An
                        ' empty or non-numeric result makes CDbl throw, which ends the whole loop
                        ' through the outer Catch.
                        SQL = "SELECT ExpPartofContract FROM Project  WHERE ProjectID = '" & fs_ProjID(CNTR3).Replace("'", "''") & "'"
                        If CDbl(gf_ExecuteQueryScalar(SQL, Session("cnGlobal"))) = True Then
                            fs_ExpensesPartOfContract(CNTR3) = 1
                        Else
                            fs_ExpensesPartOfContract(CNTR3) = 0
                        End If

                        SQL = "SELECT MSTNoItemTax from Project where ProjectID = '" & fs_ProjID(CNTR3).Replace("'", "''") & "'"
                        If CDbl(gf_ExecuteQueryScalar(SQL, Session("cnGlobal"))) = True Then
                            fs_ExcludeServiceLineTaxes(CNTR3) = 1
                        Else
                            fs_ExcludeServiceLineTaxes(CNTR3) = 0
                        End If

                        SQL = "SELECT METNoItemTax from Project where ProjectID = '" & fs_ProjID(CNTR3).Replace("'", "''") & "'"
                        If CDbl(gf_ExecuteQueryScalar(SQL, Session("cnGlobal"))) = True Then
                            fs_ExcludeExpenseLineTaxes(CNTR3) = 1
                        Else
                            fs_ExcludeExpenseLineTaxes(CNTR3) = 0
                        End If

                        ' tempStrict records whether the schedule branch computed the main taxes.
                        ' It chooses between the inline tax calculation and fp_CalculateFinalMST
                        ' below.
                        tempStrict = False

                        fs_BillSched(CNTR3) = "0"
                        fs_BSDCounter(CNTR3) = Nothing
                        fd_ClientRetainerMinus(0) = 0.0       'This has to be 0 real zero.
                        ' Only the first schedule line for this project is applied, because of the
                        ' Exit For below. The arrays follow BSDBillNum order, so this is the
                        ' lowest bill number. A match sets HasRules, which keeps the row
                        ' regardless of the minimum bill.
                        If fi_BillSchedCount > 0 Then
                            For i = 0 To fi_BillSchedCount - 1
                                If fs_BillSchedProjects(i) = fs_ProjID(CNTR3) Then
                                    fs_HasRules(CNTR3) = "-1"
                                    fs_BillSched(CNTR3) = CStr(True)
                                    ' If the scheduled retainer exceeds everything available, all
                                    ' three sources are used up and the shortfall is billed. Take
                                    ' a scheduled retainer of 500 on a net amount of 1500, with
                                    ' 100 project, 50 parent and 150 client retainer available.
                                    ' Next due is then 1500 + (500 - 100 - 150 - 50) = 1700.
                                    If Convert.ToDecimal(fs_bsRetainer(i)) > (Convert.ToDecimal(fs_RetAvail(CNTR3)) + Convert.ToDecimal(fs_ClientRetAvail(CNTR3)) + Convert.ToDecimal(fs_ParentProjectRetAvail(CNTR3))) Then
                                        fs_Retainer(CNTR3) = fs_RetAvail(CNTR3).ToString
                                        fs_RetAvail(CNTR3) = "0"
                                        fs_ClientRetApplied(CNTR3) = fs_ClientRetAvail(CNTR3)
                                        fs_PPRetApplied(CNTR3) = fs_ParentProjectRetAvail(CNTR3)
                                        fs_AmtNextDue(CNTR3) = (Convert.ToDecimal(fs_BillSchedAmount(i)) + Convert.ToDecimal(CDbl(fs_bsRetainer(i)) - CDbl(Convert.ToDecimal(fs_Retainer(CNTR3))) - CDbl(Convert.ToDecimal(fs_ClientRetApplied(CNTR3))) - CDbl(Convert.ToDecimal(fs_PPRetApplied(CNTR3))))).ToString
                                    Else
                                        ' Otherwise the scheduled retainer is drawn from project
                                        ' retainer first, then parent, then client. A retainer of
                                        ' 300 against 100 project, 150 parent and 400 client
                                        ' availability applies 100, 150 and 50. Next due is then
                                        ' the net scheduled amount.
                                        fs_Retainer(CNTR3) = fs_bsRetainer(i)
                                        temp = fs_Retainer(CNTR3)
                                        If temp <= fs_RetAvail(CNTR3) Then
                                            fs_Retainer(CNTR3) = CStr(temp)
                                            fs_ClientRetApplied(CNTR3) = "0"
                                            fs_PPRetApplied(CNTR3) = "0"
                                            fs_RetAvail(CNTR3) = fs_RetAvail(CNTR3) - temp
                                            temp = 0
                                        Else
                                            fs_Retainer(CNTR3) = CStr(CDbl(fs_RetAvail(CNTR3)))
                                            temp = temp - fs_RetAvail(CNTR3)
                                            fs_RetAvail(CNTR3) = "0"
                                        End If

                                        If temp <= fs_ParentProjectRetAvail(CNTR3) Then
                                            fs_PPRetApplied(CNTR3) = CStr(temp)
                                            fs_ClientRetApplied(CNTR3) = "0"
                                            temp = 0
                                        Else
                                            fs_PPRetApplied(CNTR3) = CStr(CDbl(fs_ParentProjectRetAvail(CNTR3)))
                                            temp = temp - fs_ParentProjectRetAvail(CNTR3)
                                        End If

                                        If temp <= fs_ClientRetAvail(CNTR3) Then
                                            fs_ClientRetApplied(CNTR3) = CStr(temp)
                                        Else
                                            fs_ClientRetApplied(CNTR3) = CStr(CDbl(fs_ClientRetAvail(CNTR3)))
                                            temp = temp - fs_ClientRetAvail(CNTR3)
                                        End If
                                        fs_AmtNextDue(CNTR3) = fs_BillSchedAmount(i)
                                    End If
                                    ' fp_RecalRetainerBS receives the three dictionaries after
                                    ' this row's retainer amounts are set. The Session copies
                                    ' below keep the applied values per row for postbacks.
                                    fp_RecalRetainerBS(CNTR3, mRetainer, mParentRetainer, minParentRetainer)
                                    Session("fs_Retainer" & CNTR3) = fs_Retainer(CNTR3)
                                    Session("fs_PPRetApplied" & CNTR3) = fs_PPRetApplied(CNTR3)
                                    Session("fs_ClientRetApplied" & CNTR3) = fs_ClientRetApplied(CNTR3)
                                    fs_BSDCounter(CNTR3) = fs_BSDCounterReal(i)
                                    fs_Memo(CNTR3) = fs_BSDNotes(i)
                                    ' Expenses are added on top of the scheduled amount unless
                                    ' BSDInclExp is true.
                                    If fi_BSDInclExp(i) <> True Then fs_AmtNextDue(CNTR3) = CDbl(fs_AmtNextDue(CNTR3)) + CDbl(fs_Exp(CNTR3))

                                    ' Unless BSDInclExtra is true, this session's tax-inclusive
                                    ' extra-work time for the project (TEXtraWork -1) is added
                                    ' when positive. For example, at WUD 1, 5 hours at 100 with 5%
                                    ' tax adds 525.
                                    If fi_BSDInclExtra(i) <> True Then
                                        SQL = "SELECT SUM(ROUND((TimeEntry.WUD)*TimeEntry.TEHours*TimeEntry.TEBillRate*(1+(((TimeEntry.tetax1)+ "
                                        SQL = SQL & "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100))," & 2 & ")) AS AmtXtraBillable FROM TimeEntry "
                                        If UCase(Session("gs_DataProvider")) = "SQL" Then
                                            SQL = SQL & "WHERE (((TimeEntry.TEBillStatus)='L') AND ((TimeEntry.BRID)='{" & Session("BR_SessionGUID").ToString & "}') AND ((TimeEntry.TEBill)=-1)  AND ((TimeEntry.TEXtraWork)=-1) AND "
                                        Else
                                            SQL = SQL & "WHERE (((TimeEntry.TEBillStatus)='L') AND ((TimeEntry.BRID)= {guid {" & Session("BR_SessionGUID").ToString & "}}) AND ((TimeEntry.TEBill)=-1)  AND ((TimeEntry.TEXtraWork)=-1) AND "
                                        End If

                                        If UCase(Session("gs_DataProvider")) = "SQL" Then
                                            SQL = SQL & "((TimeEntry.TEDate) Between '" & tmpTEStartDate & "' And '" & tmpTEEndDate & "') AND "
                                        Else
                                            SQL = SQL & "((TimeEntry.TEDate) Between #" & tmpTEStartDate & "# And #" & tmpTEEndDate & "#) AND "
                                        End If
                                        SQL = SQL & " TimeEntry.ProjectID = '" & fs_ProjID(CNTR3).Replace("'", "''") & "' "

                                        If UCase(Session("gs_DataProvider")) = "SQL" Then
                                            SQL = SQL & " AND ((TimeEntry.TEPosted)=-1)) "
                                        Else
                                            SQL = SQL & " AND ((TimeEntry.TEPosted)=-1)) "
                                        End If

                                        StrAmt = gf_ExecuteQueryScalar(SQL, Session("cnGlobal"))

                                        If StrAmt = "" Then StrAmt = "0"
                                        If CDbl(StrAmt) > 0 Then
                                            fs_AmtNextDue(CNTR3) = CDbl(fs_AmtNextDue(CNTR3)) + CDbl(StrAmt)
                                        End If

                                    End If
                                    Dim AmtNextTimeDue As Double
                                    ' AmtNextTimeDue rebuilds the gross time portion: next due
                                    ' minus expenses plus every retainer amount applied, e.g. 1700
                                    ' - 110 + 100 + 150 + 50 = 1890. It is split with the previous
                                    ' ratio, so 1890 at 0.05 gives tax 90 and service 1800.
                                    AmtNextTimeDue = CDbl(fs_AmtNextDue(CNTR3)) - CDbl(fs_Exp(CNTR3)) + CDbl(fs_Retainer(CNTR3)) + CDbl(fs_PPRetApplied(CNTR3)) + CDbl(fs_ClientRetApplied(CNTR3))
                                    Dim ServTaxExp As Double
                                    If CDbl(fs_ServiceAmt(CNTR3)) <> 0 Then
                                        ServTaxExp = CDbl(fs_ServiceTaxAmt(CNTR3)) / CDbl(fs_ServiceAmt(CNTR3))
                                    Else
                                        ServTaxExp = 0
                                    End If

                                    fs_ServiceTaxAmt(CNTR3) = CStr(AmtNextTimeDue - (AmtNextTimeDue / (1 + ServTaxExp)))
                                    If CDec(fs_ServiceTaxAmt(CNTR3)) < 0 Then fs_ServiceTaxAmt(CNTR3) = "0"
                                    fs_ServiceAmt(CNTR3) = CStr(AmtNextTimeDue - fs_ServiceTaxAmt(CNTR3))

                                    ' WUD is recomputed from the new service amount in the same
                                    ' way as in the recurring branch.
                                    If ViewState("skipWUDXtraTE") = True Then
                                        If Decimal.Parse(fs_ActualServiceAmt(CNTR3) - fs_ExtraAmount(CNTR3), System.Globalization.NumberStyles.Currency) > 0 Then fs_WUD(CNTR3) = CDbl(Decimal.Parse(fs_ServiceAmt(CNTR3) - fs_ExtraAmount(CNTR3), System.Globalization.NumberStyles.Currency) / Decimal.Parse((fs_ActualServiceAmt(CNTR3) - fs_ExtraAmount(CNTR3)), System.Globalization.NumberStyles.Currency)).ToString Else fs_WUD(CNTR3) = "1"
                                    Else
                                        If Decimal.Parse(fs_ActualServiceAmt(CNTR3), System.Globalization.NumberStyles.Currency) > 0 Then fs_WUD(CNTR3) = CDbl(Decimal.Parse(fs_ServiceAmt(CNTR3), System.Globalization.NumberStyles.Currency) / Decimal.Parse(fs_ActualServiceAmt(CNTR3), System.Globalization.NumberStyles.Currency)).ToString Else fs_WUD(CNTR3) = "1"
                                    End If
                                    fs_ExpMarkup(CNTR3) = "1"
                                    ' Main service tax is based on the service amount alone when
                                    ' line taxes are excluded, and on service plus line tax
                                    ' otherwise. At rate 8, service 1800 gives 144, while 1800 +
                                    ' 90 gives 151.20.
                                    If CBool(fs_ExcludeServiceLineTaxes(CNTR3)) = True Then
                                        fs_MainServiceTaxAmt(CNTR3) = CDbl(fs_ServiceAmt(CNTR3)) * CDbl(fs_MainServiceTax(CNTR3)) / 100
                                    Else
                                        fs_MainServiceTaxAmt(CNTR3) = (CDbl(fs_ServiceTaxAmt(CNTR3)) + CDbl(fs_ServiceAmt(CNTR3))) * (CDbl(fs_MainServiceTax(CNTR3)) / 100)
                                    End If

                                    If fs_MainExpenseTaxAmt(CNTR3) Is Nothing Then
                                        fs_MainExpenseTaxAmt(CNTR3) = 0
                                    End If

                                    ' Main expense tax follows the same rule, based on ExpAmt
                                    ' alone or on ExpAmt plus ExpTaxAmt.
                                    If fs_ExcludeExpenseLineTaxes(CNTR3) = "1" Then
                                        fs_MainExpenseTaxAmt(CNTR3) = CDec(CDbl(fs_MainExpenseTax(CNTR3)) / 100 * CDbl(fs_ExpAmt(CNTR3)))
                                    Else
                                        fs_MainExpenseTaxAmt(CNTR3) = CDec(CDbl(fs_MainExpenseTax(CNTR3)) / 100 * CDbl(CDec(fs_ExpAmt(CNTR3)) + CDec(fs_ExpTaxAmt(CNTR3))))
                                    End If

                                    ' Both taxes are rounded to DecimalPlacesForAmounts by
                                    ' formatting them as currency and parsing the text back. They
                                    ' are then added to next due.
                                    fs_MainServiceTaxAmt(CNTR3) = Double.Parse(FormatCurrency(fs_MainServiceTaxAmt(CNTR3), System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), System.Globalization.NumberStyles.Currency)
                                    fs_MainExpenseTaxAmt(CNTR3) = Double.Parse(FormatCurrency(fs_MainExpenseTaxAmt(CNTR3), System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), System.Globalization.NumberStyles.Currency)
                                    fs_AmtNextDue(CNTR3) = CDbl(fs_AmtNextDue(CNTR3)) + CDbl(fs_MainServiceTaxAmt(CNTR3)) + CDbl(fs_MainExpenseTaxAmt(CNTR3))

                                    tempStrict = True

                                    Exit For
                                End If
                            Next
                        End If

                        ' Cost + Fixed Fee and Cost + Percentage read the project's fixed fee and
                        ' the fee billed to date from PTran. fp_calculateFixedFee then works on
                        ' this slot.
                        If fs_ConType(CNTR3) = "Cost + Fixed Fee" Or fs_ConType(CNTR3) = "Cost + Percentage" Then
                            SQL = "SELECT FixedFee FROM Project WHERE ProjectID = '" & fs_ProjID(CNTR3).Replace("'", "''") & "'"
                            fs_ProjectFixedFee(CNTR3) = gf_ExecuteQueryScalar(SQL, Session("cnGlobal"))

                            If dssrc.Tables("PTran").Rows.Count <> 0 Then
                                row = dssrc.Tables("PTran").Select("ProjID = '" & Replace(FromDate, "'", "''") & "'")
                                If row.Length > 0 Then
                                    If Not IsDBNull(row(0).Item("FixedFeeToDate")) Then  'Projects
                                        fs_fixedFeeToDate(CNTR3) = row(0).Item("FixedFeeToDate")
                                    Else
                                        fs_fixedFeeToDate(CNTR3) = "0"
                                    End If
                                Else
                                    fs_fixedFeeToDate(CNTR3) = "0"
                                End If
                            End If

                            Call fp_calculateFixedFee(CNTR3)

                        ElseIf Not (fs_ConType(CNTR3) = "Recurring + Hourly") Then
                            ' Other contract types get no fixed fee, except Recurring + Hourly,
                            ' which keeps the recurring amount set above.
                            fs_fixedFee(CNTR3) = "0"
                        End If

                        ' MaxRetainageAmt and the retainage billed to date feed
                        ' fp_calculateRetainage below.
                        SQL = "SELECT MaxRetainageAmt FROM Project WHERE ProjectID = '" & fs_ProjID(CNTR3).Replace("'", "''") & "'"
                        fs_MaxRetainageAmt(CNTR3) = gf_ExecuteQueryScalar(SQL, Session("cnGlobal"))

                        If dssrc.Tables("PTran").Rows.Count <> 0 Then
                            row = dssrc.Tables("PTran").Select("ProjID = '" & Replace(FromDate, "'", "''") & "'")
                            If row.Length > 0 Then
                                If Not IsDBNull(row(0).Item("RetainageAmountToDate")) Then  'Projects
                                    fs_retainageTillDate(CNTR3) = row(0).Item("RetainageAmountToDate")
                                Else
                                    fs_retainageTillDate(CNTR3) = "0"
                                End If
                            Else
                                fs_retainageTillDate(CNTR3) = "0"
                            End If
                        End If

                        ' Without a schedule line, the main taxes are computed here from the
                        ' current amounts. Rate 8 on service 1000 plus tax 50 gives 84, or 80 when
                        ' line taxes are excluded. Values under a cent become 0, and both taxes
                        ' are rounded through FormatCurrency and added to next due.
                        If tempStrict = False Then

                            tServServAmt = CDec(fs_ServiceAmt(CNTR3)) + CDec(fs_ServiceTaxAmt(CNTR3))
                            tExpServAmt = CDec(fs_ExpAmt(CNTR3)) + CDec(fs_ExpTaxAmt(CNTR3))
                            If fs_ExcludeServiceLineTaxes(CNTR3) = "1" Then
                                tMSTAmt = CStr(CDec(CDbl(fs_MainServiceTax(CNTR3)) / 100 * CDbl(fs_ServiceAmt(CNTR3))))
                            Else
                                tMSTAmt = CStr(CDec(CDbl(fs_MainServiceTax(CNTR3)) / 100 * CDbl(tServServAmt)))
                            End If

                            If fs_ExcludeExpenseLineTaxes(CNTR3) = "1" Then
                                tMETAmt = CStr(CDec(CDbl(fs_MainExpenseTax(CNTR3)) / 100 * CDbl(fs_ExpAmt(CNTR3))))
                            Else
                                tMETAmt = CStr(CDec(CDbl(fs_MainExpenseTax(CNTR3)) / 100 * CDbl(tExpServAmt)))
                            End If

                            If Math.Abs(CDbl(tMSTAmt)) < 0.01 Then tMSTAmt = "0"
                            If Math.Abs(CDbl(tMETAmt)) < 0.01 Then tMETAmt = "0"
                            tMSTAmt = CStr(Double.Parse(FormatCurrency(tMSTAmt, System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), System.Globalization.NumberStyles.Currency))
                            tMETAmt = CStr(Double.Parse(FormatCurrency(tMETAmt, System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), System.Globalization.NumberStyles.Currency))

                            fs_AmtNextDue(CNTR3) = CDec(fs_AmtNextDue(CNTR3)) + CDec(tMSTAmt) + CDec(tMETAmt)
                            fs_MainServiceTaxAmt(CNTR3) = CStr(Double.Parse(FormatCurrency(tMSTAmt, System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), System.Globalization.NumberStyles.Currency))
                            fs_MainExpenseTaxAmt(CNTR3) = CStr(Double.Parse(FormatCurrency(tMETAmt, System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), System.Globalization.NumberStyles.Currency))

                        Else
                            ' When a schedule line was applied, its taxes were already added
                            ' above, and fp_CalculateFinalMST is called for this slot instead.
                            Call fp_CalculateFinalMST(CNTR3)
                        End If
                        ' fp_calculateRetainage runs for every slotted row after the taxes are in
                        ' place, before the minimum-bill test.
                        Call fp_calculateRetainage(CNTR3)

                        ' Residues under a cent, left by the splits and subtractions, are shown as
                        ' "0".
                        If Math.Abs(CDbl(fs_ExtraAmount(CNTR3))) < 0.01 Then
                            fs_ExtraAmount(CNTR3) = "0"
                        End If

                        If Math.Abs(CDbl(fs_ExtraAmountBilledToDate(CNTR3))) < 0.01 Then
                            fs_ExtraAmountBilledToDate(CNTR3) = "0"
                        End If
                        If Math.Abs(CDbl(fs_ServiceAmt(CNTR3))) < 0.01 Then
                            fs_ServiceAmt(CNTR3) = "0"
                        End If
                        If Math.Abs(CDbl(fs_ExpAmt(CNTR3))) < 0.01 Then
                            fs_ExpAmt(CNTR3) = "0"
                        End If
                        If Math.Abs(CDbl(fs_ServiceTaxAmt(CNTR3))) < 0.01 Then
                            fs_ServiceTaxAmt(CNTR3) = "0"
                        End If

                        If Math.Abs(CDbl(fs_ExpTaxAmt(CNTR3))) < 0.01 Then
                            fs_ExpTaxAmt(CNTR3) = "0"
                        End If

                        ' The invoice date defaults to today's short date.
                        fs_InvDate(CNTR3) = Format(Now(), "Short Date")
                        If Math.Abs(CDbl(fs_ExtraTaxAmount(CNTR3))) < 0.01 Then
                            fs_ExtraTaxAmount(CNTR3) = "0"
                        End If
                        If Math.Abs(CDbl(fs_ExtraExpAmount(CNTR3))) < 0.01 Then
                            fs_ExtraExpAmount(CNTR3) = "0"
                        End If
                        If Math.Abs(CDbl(fs_ExtraExpTaxAmount(CNTR3))) < 0.01 Then
                            fs_ExtraExpTaxAmount(CNTR3) = "0"
                        End If
                        If Math.Abs(CDbl(fs_ExtraTaxAmtBilledToDate(CNTR3))) < 0.01 Then
                            fs_ExtraTaxAmtBilledToDate(CNTR3) = "0"
                        End If
                        If Math.Abs(CDbl(fs_ExtraExpAmountBilledToDate(CNTR3))) < 0.01 Then
                            fs_ExtraExpAmountBilledToDate(CNTR3) = "0"
                        End If

                        If Math.Abs(CDbl(fs_ExtraExpTaxAmtBilledToDate(CNTR3))) < 0.01 Then
                            fs_ExtraExpTaxAmtBilledToDate(CNTR3) = "0"
                        End If

                        ' subApplyTaxCeiling receives the row's main service tax, main expense tax
                        ' and next-due amount after all the adjustments above.
                        Call subApplyTaxCeiling(fs_MainServiceTaxAmt(CNTR3), fs_MainExpenseTaxAmt(CNTR3), fs_AmtNextDue(CNTR3))

                        ' With blnUsePercent set, rows without rules (HasRules "0") go through
                        ' PrintAmtPercent. Convert.ToInt16 reads the "0" or "-1" stored in
                        ' HasRules.
                        If blnUsePercent = True And Convert.ToInt16(fs_HasRules(CNTR3).Trim) = 0 Then
                            PrintAmtPercent(CNTR3)
                        End If
                        fstempAmtNextDue = fs_AmtNextDue(CNTR3)
                        ' A row is dropped when next due is below GSMinimumBillAmount, it has no
                        ' rules, and its SelectionFlag is not -1. With a minimum of 50, a project
                        ' owing 30 from time alone is removed. Its slot is blanked and CNTR3 steps
                        ' back, so the next qualifying project overwrites it.
                        If Convert.ToDecimal(fs_AmtNextDue(CNTR3)) < Decimal.Parse(ViewState("GSMinimumBillAmount"), System.Globalization.NumberStyles.Currency) And fs_HasRules(CNTR3).Trim <> "-1" And TempUpdated <> -1 Then
                            fs_Grp(CNTR3) = ""
                            fs_ProjID(CNTR3) = ""
                            fs_Description(CNTR3) = ""
                            fs_ConType(CNTR3) = ""
                            fs_ConAmt(CNTR3) = ""
                            fs_DueDate(CNTR3) = ""
                            fs_VenServiceAmt(CNTR3) = ""
                            fs_VenServiceTaxAmt(CNTR3) = ""
                            fs_VenExpAmt(CNTR3) = ""
                            fs_VenExpTaxAmt(CNTR3) = ""
                            fs_HasRules(CNTR3) = ""
                            fs_WUD(CNTR3) = ""
                            fs_ExpMarkup(CNTR3) = ""
                            fs_AmtBilled(CNTR3) = ""
                            fs_AmtPaid(CNTR3) = ""
                            fs_AmtOwed(CNTR3) = ""
                            fs_Hrs(CNTR3) = ""
                            fs_AmtBillable(CNTR3) = ""
                            fs_Exp(CNTR3) = ""
                            fs_Retainer(CNTR3) = ""
                            fs_Discount(CNTR3) = ""
                            fs_AmtNextDue(CNTR3) = ""
                            fs_Bill(CNTR3) = ""
                            fs_Joint(CNTR3) = ""
                            fs_ClientID(CNTR3) = ""
                            fs_ParentProject(CNTR3) = ""
                            fs_PhaseDescription(CNTR3) = ""
                            fs_ClassID(CNTR3) = ""
                            fs_ARAccountID(CNTR3) = ""
                            fs_IncomeAccountID(CNTR3) = ""


                            gs_LinkTEAttachments(CNTR3) = ""
                            gs_LinkELAttachments(CNTR3) = ""
                            fs_ProjectStatus(CNTR3) = ""
                            fs_ProjMgr(CNTR3) = ""
                            fs_TermID(CNTR3) = Nothing
                            fs_CurID(CNTR3) = Nothing
                            fs_Row(CNTR3) = ""
                            fs_BillSched(CNTR3) = ""
                            fs_BSDCounter(CNTR3) = Nothing
                            fs_Memo(CNTR3) = ""
                            fs_Memo2(CNTR3) = ""
                            fs_RetPaid(CNTR3) = ""
                            fs_RetApply(CNTR3) = ""
                            fs_RetAvail(CNTR3) = ""
                            fs_ClientRetAvail(CNTR3) = ""
                            fs_RootProject(CNTR3) = ""
                            fs_ParentProjectRetAvail(CNTR3) = ""
                            fs_ExtraAmount(CNTR3) = ""
                            fs_ExtraAmountBilledToDate(CNTR3) = ""
                            fs_ServiceAmt(CNTR3) = ""
                            fs_ExpAmt(CNTR3) = ""
                            fs_ServiceTaxAmt(CNTR3) = ""
                            fs_ExpTaxAmt(CNTR3) = ""
                            fs_ProjJointFlag(CNTR3) = False
                            fs_InvDate(CNTR3) = ""
                            fs_CliConID(CNTR3) = ""
                            fs_MainServiceTax(CNTR3) = ""
                            fs_MainExpenseTax(CNTR3) = ""
                            fs_MainServiceTaxAmt(CNTR3) = ""
                            fs_MainExpenseTaxAmt(CNTR3) = ""
                            fs_PercentComplete(CNTR3) = ""
                            fs_ServiceAmtBilledtoDate(CNTR3) = ""
                            fs_ServiceTaxAmtBilledtoDate(CNTR3) = ""
                            fs_MSTBilledToDate(CNTR3) = ""
                            fs_METBilledToDate(CNTR3) = ""
                            fs_ExpAmtBilledtoDate(CNTR3) = ""
                            fs_ExpTaxAmtBilledToDate(CNTR3) = ""
                            fs_USEDWUD(CNTR3) = ""
                            ViewState("fs_USEDWUD" & CNTR3) = Nothing
                            fs_RetainageAmt(CNTR3) = ""
                            fs_retainageTillDate(CNTR3) = ""
                            fs_MaxRetainageAmt(CNTR3) = ""
                            fs_fixedFee(CNTR3) = "0"
                            fs_fixedFeeToDate(CNTR3) = ""
                            fs_ProjectFixedFee(CNTR3) = ""
                            fs_ExcludeServiceLineTaxes(CNTR3) = ""
                            fs_ExcludeExpenseLineTaxes(CNTR3) = ""
                            fs_ExpensesPartOfContract(CNTR3) = ""
                            fs_SkipCustomInvoiceUpdate(CNTR3) = ""
                            fs_RetainagePayAmtToDate(CNTR3) = ""
                            fs_ExtraTaxAmount(CNTR3) = ""
                            fs_ExtraExpAmount(CNTR3) = ""
                            fs_ExtraExpTaxAmount(CNTR3) = ""
                            fs_ExtraTaxAmtBilledToDate(CNTR3) = ""
                            fs_ExtraExpAmountBilledToDate(CNTR3) = ""
                            fs_ExtraExpTaxAmtBilledToDate(CNTR3) = ""
                            CNTR3 = CNTR3 - 1
                        Else
                            ' Kept rows are passed to fp_AddData with their slot index.
                            Call fp_AddData(CNTR3, False)
                            ' k keeps a running total of retainer on kept rows, less retainer
                            ' paid, and never drops below 0. Retainer 200 with 150 paid adds 50. k
                            ' is an Integer, so each step is rounded to a whole number.
                            k += CDbl(fs_Retainer(CNTR3))  'don't let theis get less than 0
                            If k > 0 Then
                                If CDbl(fs_RetPaid(CNTR3)) > 0 Then k = k - CDbl(fs_RetPaid(CNTR3))
                            End If
                            If k < 0 Then
                                k = 0
                            End If
                        End If


                    End If
                End With
            Next

        Catch ex As Exception
            ' Any failure logs the exception and ends the retrieval. Rows already passed to
            ' fp_AddData remain, and the adapter and dataset are disposed in the Finally.
            gp_LogExceptionHandler(ex, False, "")
        Finally
            If CDA IsNot Nothing Then CDA.Dispose()
            dssrc.Dispose()
        End Try
    End Sub

End Class
