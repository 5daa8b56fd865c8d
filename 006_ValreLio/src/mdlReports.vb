' Holds shared report state and two helpers for report screens. fp_MainFilter widens a project
' selection held in a DataTable so that sub-projects of each selected parent are also selected.
' fp_CheckStatementReportCompatibility loads a Crystal Reports template, checks that it uses the
' tables a statement needs, and stores the outcome in the session. It then rejects a template
' already listed in the session's statement table. Both read the current HTTP session.
Imports System.Data.OleDb
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports System.IO

Partial Public Module mdlReports

    Public g_ReportObject As ArrayList = New ArrayList()
    Public g_ReportObject_SWP As ArrayList = New ArrayList()
    Private gs_ReportDir As String = ""
    Public Const ACCESS_ARCHIVE_FILE_EXTENSION As String = ".ar16"

    Dim gs_Company_CusLabels(21) As String
    Dim gs_Company_CusLabelsType(5) As String

    Dim gs_FormulaName(100) As String
    Dim gs_FormulaValue(100) As String
    Dim gi_PrintFormulasLoaded As Boolean = False

    Private _statementTemplatesArray() As String = {"Statement(by project).rpt", "Statement(by project) Complete.rpt", "Statement(by client).rpt", "Statement(by client) Complete.rpt", "Statement(detail).rpt"}
    Private _FirstDayWeek As String
    Private _commandSQL As Dictionary(Of String, String)


    ''' <summary>
    ''' Changes ldtfilter in place by setting SEL to 1 on sub-project rows. It only acts when the
    ''' checkbox is checked, cmb equals the session's project label followed by " ID", and
    ''' fb_IncSubProjectsOnParProj is True.
    ''' </summary>
    Public Function fp_MainFilter(ByVal chkbox As CheckBox, ByVal cmb As String, ByVal ldtfilter As DataTable, fb_IncSubProjectsOnParProj As Boolean)
        Try
            Dim dr() As DataRow
            Dim projectDt As DataTable


            If (chkbox.Checked = True) Then
                If cmb = Current.Session.Item("gs_Project_CusLabels_0") & " ID" Then
                    If fb_IncSubProjectsOnParProj = True Then
                        projectDt = Nothing
                        Dim SubProjectList As New ArrayList
                        For Each DtRow As DataRow In ldtfilter.Rows
                            ' A row whose ID is not currently selected (Sel is 0) is not treated
                            ' as a parent.
                            If ldtfilter.Select("Sel<>0 AND [" & ldtfilter.Columns(0).ColumnName & "] ='" & DtRow(0).ToString().Replace("'", "''") & "'").Length = 0 Then
                                Continue For
                            Else
                                ' Single quotes are doubled so an ID containing an apostrophe
                                ' stays inside the SQL literal. A project that is no row's
                                ' ParentProjectID is skipped here.
                                If Val(CStr(gf_ExecuteQuery(Current.Session.Item("cnGlobal"), "SELECT Count(ProjectID) " & " FROM Project" & " WHERE ParentProjectID='" & ldtfilter.Select("Sel<>0 AND [" & ldtfilter.Columns(0).ColumnName & "] ='" & DtRow(0).ToString().Replace("'", "''") & "'")(0)(0).ToString().Replace("'", "''") & "'")) & "") = 0 Then Continue For
                            End If
                            ' The loop below reads projectDt's rows after this call, using the
                            ' first column of each row as a sub-project ID.
                            gf_GetSubLevelsOfProject(ldtfilter.Select("Sel<>0 AND [" & ldtfilter.Columns(0).ColumnName & "] ='" & DtRow(0).ToString().Replace("'", "''") & "'")(0)(0), "", projectDt)

                            For lintRow = 0 To projectDt.Rows.Count - 1
                                dr = ldtfilter.Select("[" & ldtfilter.Columns(0).ColumnName & "] ='" & projectDt.Rows(lintRow)(0).ToString.Replace("'", "''") & "'")
                                SubProjectList.Add(projectDt.Rows(lintRow)(0).ToString)
                            Next
                        Next
                        ' Marking waits until every parent has been scanned, so rows selected here
                        ' are never expanded as parents in the same call. A sub-project with no
                        ' matching row in ldtfilter is ignored.
                        For iRow = 0 To SubProjectList.Count - 1
                            dr = ldtfilter.Select("[" & ldtfilter.Columns(0).ColumnName & "] ='" & SubProjectList(iRow).ToString.Replace("'", "''") & "'")
                            If dr.Length > 0 Then dr(0)("SEL") = 1
                        Next

                    End If
                End If
            End If

        Catch ex As Exception
            ' The exception is logged and not rethrown, so ldtfilter may be left partly marked.
            gp_LogExceptionHandler(ex, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only if the template is compatible and not already listed. pReturnMessage is
    ''' set only on a rejection.
    ''' </summary>
    Public Function fp_CheckStatementReportCompatibility(ByRef pReportFile As String, ByRef pReturnMessage As String) As Boolean
        Try
            Dim i As Integer
            Dim bClientExist As Boolean
            Dim bInvoiceExist As Boolean
            Dim bPaymentExist As Boolean
            Dim bProjectExist As Boolean
            Dim bTransTableExist As Boolean

            Dim objRptTemp As New ReportDocument
            objRptTemp.Load(pReportFile)
            ' All four tables, Project, Client, Payment and TransactionTable, must appear. For
            ' example, a template with only Project, Client and Payment fails.
            For i = 0 To objRptTemp.Database.Tables.Count - 1
                If objRptTemp.Database.Tables(i).Name = "Project" Then
                    bProjectExist = True
                End If

                If objRptTemp.Database.Tables(i).Name = "Client" Then
                    bClientExist = True
                End If

                If objRptTemp.Database.Tables(i).Name = "Payment" Then
                    bPaymentExist = True
                End If

                If objRptTemp.Database.Tables(i).Name = "TransactionTable" Then
                    bTransTableExist = True
                End If
            Next
            ' The document is closed and disposed before the session is updated.
            objRptTemp.Close()
            objRptTemp.Dispose()

            If Not (bProjectExist) Or Not (bClientExist) Or Not (bPaymentExist) Or Not (bTransTableExist) Then
                pReturnMessage = "This report file is not compatible with the Statements Screen.Please choose another template."
                Fp_CheckStatementReportCompatibility = False
                ' The session flag records only the table check, not the duplicate check below.
                Current.Session.Item("StatementReportCompatibility") = False
            Else
                Fp_CheckStatementReportCompatibility = True
                Current.Session.Item("StatementReportCompatibility") = True
            End If

            If Fp_CheckStatementReportCompatibility = True Then
                Dim tempDt As New DataTable
                tempDt = Current.Session.Item("dtTemp_Statements")
                ' Column 1 of dtTemp_Statements is compared with the full pReportFile value. On a
                ' match the result is False, but the session flag stays True.
                For i = 0 To tempDt.Rows.Count - 1
                    If tempDt.Rows(i).Item(1) = pReportFile Then
                        pReturnMessage = "This report file is already added to the Statements Screen.Please choose another template."
                        Return False
                    End If
                Next
            End If
        Catch
            ' Any failure, such as a load error or a missing session table, returns False without
            ' setting pReturnMessage.
            Return False
        End Try

    End Function


End Module
