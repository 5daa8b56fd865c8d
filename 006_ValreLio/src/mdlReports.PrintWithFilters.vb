' Runs Crystal Reports for a web page and adjusts report documents before they are shown.
' gp_PrintReportWithFilters passes a report path, a record filter and optional formula name/value
' arrays to gp_PrintReportNET with fixed preview settings, then either shows the returned message
' or registers a script that opens Report_View.aspx in a popup. gp_UpdateCommandObjectSQL repoints
' SQL command tables whose alias is a key of commandSQL at the server and catalog held in session.
' commandSQL rebuilds its dictionary only when the week-begin day read from BQSTable differs from
' the value kept in _FirstDayWeek. Other helpers check report parameters, build the company
' phone/fax formula, look up an e-mail address and load a check-style report.
Imports Utils

Imports System.Data.OleDb
Imports System.Web

Imports CrystalDecisions
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine

Imports CrystalDecisions.ReportAppServer

Partial Public Module mdlReports

    '=======================================================================================
    '=======================================================================================
    Public Sub gp_PrintReportWithFilters(ByRef pReportFullPath As String, ByRef pFilterString As String, Optional ByVal strformulaName() As String = Nothing, Optional ByVal strformulaValue() As String = Nothing)
        ' Forwards the report to gp_PrintReportNET as a preview ("PV") with no custom title,
        ' e-mail or style, then turns its string result into user feedback; any exception is
        ' logged and not rethrown.
        Dim lsFilterString As String = ""
        Dim lsFormulaName() As String = Nothing
        Dim lsFormulaValue() As String = Nothing

        Dim lsReportFileNameFull As String = ""
        Dim lsResult As String = ""
        Dim lsReportFileName As String = ""
        Dim lsReportNameToShow As String = ""

        Dim liParameters As Short = 0


        lsFilterString = pFilterString

        Try

            lsFormulaName = strformulaName
            lsFormulaValue = strformulaValue
            If lsFormulaName IsNot Nothing Then
                ' The formula count sent on is the name array's length, so passing no names gives
                ' 0 even if values were supplied.
                liParameters = lsFormulaName.Length
            End If

            lsReportFileNameFull = pReportFullPath
            lsReportFileName = System.IO.Path.GetFileNameWithoutExtension(lsReportFileNameFull)
            lsReportNameToShow = lsReportFileName

            ' The stripped name becomes the popup's window name, for example "Sales (Q1) - A&B"
            ' becomes "SalesQ1AB"; a later report with the same stripped name reuses that browser
            ' window.
            lsReportNameToShow = Replace(lsReportNameToShow, " ", "")
            lsReportNameToShow = Replace(lsReportNameToShow, "(", "")
            lsReportNameToShow = Replace(lsReportNameToShow, ")", "")
            lsReportNameToShow = Replace(lsReportNameToShow, "-", "")
            lsReportNameToShow = Replace(lsReportNameToShow, ",", "")
            lsReportNameToShow = Replace(lsReportNameToShow, "-", "")
            lsReportNameToShow = Replace(lsReportNameToShow, "&", "")
            lsReportNameToShow = Replace(lsReportNameToShow, "+", "")
            lsReportNameToShow = Replace(lsReportNameToShow, "%", "")

            Dim psPrintType As String = "PV"
            Dim psCustomTitle As String = ""
            Dim pbPreview As Boolean = True
            Dim psEmailAddress As String = ""
            Dim lbIsokIQ As Boolean = False
            Dim ps_CustomFullPath As String = ""
            Dim pbPrevieToFullWindowSize As Boolean = False
            Dim pbExtraOption As Boolean = False
            Dim psEmailSubject As String = ""
            Dim psReportPreStyle As String = ""
            Dim psError As String = ""

            lsResult = gp_PrintReportNET(psPrintType, lsReportFileNameFull, lsFilterString, liParameters, lsFormulaName, lsFormulaValue, psCustomTitle, pbPreview, psEmailAddress, lbIsokIQ, Nothing, ps_CustomFullPath, pbPrevieToFullWindowSize, pbExtraOption, psEmailSubject, Nothing, psReportPreStyle, psError, False, "", False)

            ' Assigning the current handler to a Page is a late-bound conversion, so a request
            ' whose handler is not a Page fails here and ends up in the catch block.
            Dim myCurrentControl As Web.UI.Page = HttpContext.Current.CurrentHandler

            ' An empty result means the report is ready and the viewer popup is opened; "False"
            ' shows nothing; any other text is shown as an alert, JavaScript-encoded so quotes in
            ' the message cannot break the generated script.
            If lsResult <> "" Then
                If lsResult <> "False" Then
                    Alert.Show(Web.HttpUtility.JavaScriptStringEncode(lsResult), "alert", False, "MID", "Alert Panel")
                End If
            Else
                myCurrentControl.Page.ClientScript.RegisterClientScriptBlock(GetType(mdlReports), "MyWin", "<script language=Javascript> var RptWnd=window.open('../ReportCenter/Report_View.aspx','" & lsReportNameToShow & "','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=1024');if(RptWnd!=null){RptWnd.focus()}</script>")
            End If


        Catch ex As Exception
            gp_LogExceptionHandler(ex, False)

        Finally


        End Try
    End Sub


    '=======================================================================================
    '=======================================================================================
    Public Function fp_CheckParametrizedReport(ByRef prpt As CrystalDecisions.CrystalReports.Engine.ReportDocument) As Short
        ' Returns 1 when the first parameter field that is a result field or has a Usage other
        ' than 2 and 26 does not carry the description "BRINOMEX_RUNTIME_PARAMETER"; returns 0
        ' when there are no parameters, none qualify, that field has the description, or any error
        ' occurs.
        Dim li_Response As Short = 0
        Dim lclientDoc As CrystalDecisions.ReportAppServer.ClientDoc.ISCDReportClientDocument
        Dim li As Integer

        Try
            lclientDoc = prpt.ReportClientDocument
            For li = 0 To lclientDoc.DataDefController.DataDefinition.ParameterFields.Count - 1
                ' CObj makes the Usage reads late-bound, so the property is resolved at run time
                ' on whatever object the collection returns.
                If lclientDoc.DataDefController.DataDefinition.ResultFields.FindIndexOf(lclientDoc.DataDefController.DataDefinition.ParameterFields(li)) <> -1 OrElse _
                            (CObj(lclientDoc.DataDefController.DataDefinition.ParameterFields(li)).Usage <> 2 AndAlso CObj(lclientDoc.DataDefController.DataDefinition.ParameterFields(li)).Usage <> 26) Then

                    If lclientDoc.DataDefController.DataDefinition.ParameterFields(li).Description = "BRINOMEX_RUNTIME_PARAMETER" Then
                        ' The loop stops at the first qualifying field either way, so parameters
                        ' after it are never looked at.
                        Exit For
                    Else
                        li_Response = 1
                        Exit For
                    End If
                End If
            Next

            fp_CheckParametrizedReport = li_Response

        Catch ex As Exception
            fp_CheckParametrizedReport = 0
        End Try
    End Function

    ''' <summary>
    ''' Every read runs the week-begin query; the cached dictionary is reused only if it exists and
    ''' the new result equals the stored one, otherwise all six entries are rebuilt.
    ''' </summary>
    Private ReadOnly Property commandSQL() As Dictionary(Of String, String)
        Get
            Dim ls_FirstDayWeek As Object

            ' Maps the BQSTable day name case-insensitively to a DATEFIRST number, e.g. 'monday'
            ' gives 1; an unrecognised name gives 7.
            Dim SQLStatement As Object = "SELECT "
            SQLStatement += "CASE UPPER(Convert(VARCHAR,ParamValue)) "
            SQLStatement += "WHEN 'MONDAY' THEN 1 "
            SQLStatement += "WHEN 'TUESDAY' THEN 2 "
            SQLStatement += "WHEN 'WEDNESDAY' THEN 3 "
            SQLStatement += "WHEN 'THURSDAY' THEN 4 "
            SQLStatement += "WHEN 'FRIDAY' THEN 5 "
            SQLStatement += "WHEN 'SATURDAY' THEN 6 "
            SQLStatement += "WHEN 'SUNDAY' THEN 7 "
            SQLStatement += "ELSE  7 "
            SQLStatement += "END FROM BQSTable WHERE ParamName='WEEK_WEEKBEGINDAY';"

            ls_FirstDayWeek = gf_ExecuteQueryScalar(SQLStatement, HttpContext.Current.Session("CnGlobal"))

            If _commandSQL IsNot Nothing AndAlso _FirstDayWeek = ls_FirstDayWeek Then
                Return _commandSQL
            End If

            ' The raw query result is stored before the default below is applied, so the cache is
            ' compared against what the database returned.
            _FirstDayWeek = ls_FirstDayWeek

            If ls_FirstDayWeek Is Nothing OrElse ls_FirstDayWeek = "" Then
                ls_FirstDayWeek = "7"
            End If

            Dim lCommandSQL As New Dictionary(Of String, String)
            ' Each command runs SET DATEFIRST first so the week-based views see the configured
            ' first day of the week, e.g. "SET DATEFIRST 1;" followed by the SELECT.
            lCommandSQL.Add("MyEPDWeekDetails", "SET DATEFIRST " & ls_FirstDayWeek & ";" & vbNewLine & "Select * from EPDWeekDetails;")
            lCommandSQL.Add("MyEPDWeekDetailsAmount", "SET DATEFIRST " & ls_FirstDayWeek & ";" & vbNewLine & "Select * from EPDWeekDetailsAmount;")
            ' OPTION (maxrecursion 10000) lets recursive queries in these views nest up to 10000
            ' levels instead of the SQL Server default of 100.
            lCommandSQL.Add("MyEPDWeeklySmartView", "SET DATEFIRST " & ls_FirstDayWeek & ";" & vbNewLine & "Select * from EPDSmartFinal OPTION (maxrecursion 10000);")
            lCommandSQL.Add("MyEPDSmartFinalAmount", "SET DATEFIRST " & ls_FirstDayWeek & ";" & vbNewLine & "Select * from EPDSmartFinalAmount OPTION (maxrecursion 10000);")
            lCommandSQL.Add("MyEPDMonthSmartFinal", "SET DATEFIRST " & ls_FirstDayWeek & ";" & vbNewLine & "Select * from EPDMonthSmartFinal OPTION (maxrecursion 10000);")
            lCommandSQL.Add("MyEPDMonthSmartFinalAmount", "SET DATEFIRST " & ls_FirstDayWeek & ";" & vbNewLine & "Select * from EPDMonthSmartFinalAmount OPTION (maxrecursion 10000);")
            _commandSQL = lCommandSQL

            Return _commandSQL
        End Get
    End Property

    ''' <summary>
    ''' Only command tables whose alias is a key of commandSQL are replaced; other tables and
    ''' command tables with unknown aliases keep their definition and connection.
    ''' </summary>
    Public Sub gp_UpdateCommandObjectSQL(ByRef pRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef fs_ArchiveConnectString As String)
        Dim lClientDoc As CrystalDecisions.ReportAppServer.ClientDoc.ISCDReportClientDocument
        Dim lITable As CrystalDecisions.ReportAppServer.DataDefModel.Table
        Dim lCommandTable As CrystalDecisions.ReportAppServer.DataDefModel.CommandTable = Nothing
        Dim lconnectionInfo As CrystalDecisions.ReportAppServer.DataDefModel.ConnectionInfo = Nothing
        Dim lpropertyBag As CrystalDecisions.ReportAppServer.DataDefModel.PropertyBag = Nothing
        Dim ls_CommandSQL As String

        Try
            lClientDoc = pRpt.ReportClientDocument

            For Each lITable In lClientDoc.DatabaseController.Database.Tables

                If TypeOf lITable Is CrystalDecisions.ReportAppServer.DataDefModel.CommandTable Then
                    ' Reading commandSQL here and again below runs the week-begin query twice for
                    ' each command table.
                    If Not commandSQL.ContainsKey(lITable.Alias) Then Continue For


                    ls_CommandSQL = commandSQL(lITable.Alias)

                    'Get our CommandTable and save the new CommandText
                    lCommandTable = New CrystalDecisions.ReportAppServer.DataDefModel.CommandTable
                    ' The replacement keeps the old table's alias, name and qualified name, so
                    ' report fields bound to that table still resolve; only the SQL text and
                    ' connection change.
                    lCommandTable.Alias = lITable.Alias
                    lCommandTable.Name = lITable.Name
                    lCommandTable.QualifiedName = lITable.QualifiedName
                    lCommandTable.CommandText = ls_CommandSQL

                    lconnectionInfo = New CrystalDecisions.ReportAppServer.DataDefModel.ConnectionInfo
                    lpropertyBag = New CrystalDecisions.ReportAppServer.DataDefModel.PropertyBag

                    'First, get the connection info from the report
                    CType(lClientDoc.DatabaseController, CrystalDecisions.ReportAppServer.Controllers.ISCRDatabaseController).GetConnectionInfos(Nothing)(0).CopyTo(lconnectionInfo, True)


                    ' Every replaced table starts from a copy of the report's first connection
                    ' info, which is then overwritten with session values.
                    With lconnectionInfo

                        lpropertyBag = lconnectionInfo.Attributes("QE_LogonProperties")


                        With lpropertyBag
                            .Item("Data Source") = HttpContext.Current.Session("gs_ServerName") 'this must be with a \\INSTANCENAME
                            .Item("Locale Identifier") = "1033"
                            .Item("OLE DB Services") = "-5"
                            .Item("Provider") = "SQLOLEDB" 'The Data Provider
                            .Item("Connect Timeout") = "15"
                            .Item("General Timeout") = "0"

                            ' The archive string is only tested for being empty; when it is not,
                            ' "ARK" is appended to the session catalog, e.g. "Payroll" becomes
                            ' "PayrollARK". The same choice is repeated for QE_DatabaseName below.
                            If fs_ArchiveConnectString = "" Then
                                .Item("Initial Catalog") = HttpContext.Current.Session("gs_InitialCatalog")
                            Else
                                .Item("Initial Catalog") = HttpContext.Current.Session("gs_InitialCatalog") & "ARK"
                            End If


                            ' A session UseWinAuth of 0 selects SQL logins, which also makes the
                            ' block below set user name and password from gs_saUID and gs_saPWD;
                            ' any other value turns on integrated security.
                            If HttpContext.Current.Session("UseWinAuth") = 0 Then
                                .Item("Integrated Security") = "0"
                            Else
                                .Item("Integrated Security") = "1"
                            End If

                            .Item("Tag with column collation when possible") = "0"
                            .Item("Use Encryption for Data") = "0"

                        End With

                        'Set the QE "Attributes" -- yes, there are (at least) two 'Attributes' for each connection info item == "QE_" and "CRQE_"

                        With .Attributes

                            If fs_ArchiveConnectString = "" Then
                                .Item("QE_DatabaseName") = HttpContext.Current.Session("gs_InitialCatalog")
                            Else
                                .Item("QE_DatabaseName") = HttpContext.Current.Session("gs_InitialCatalog") & "ARK"
                            End If

                            .Item("QE_ServerDescription") = HttpContext.Current.Session("gs_ServerName")
                        End With

                        If HttpContext.Current.Session("UseWinAuth") = 0 Then
                            .UserName = "<sql-user>"
                            .Password = "<sql-password>"
                            .UserName = HttpContext.Current.Session("gs_saUID")
                            .Password = HttpContext.Current.Session("gs_saPWD")
                        End If

                        ' Writing the bag back into the attributes makes the edited logon
                        ' properties part of the connection the new table carries.
                        .Attributes("QE_LogonProperties") = lpropertyBag

                    End With

                    lCommandTable.ConnectionInfo = lconnectionInfo
                    ' Swaps the old table for the new one inside the report's database definition.
                    lClientDoc.DatabaseController.SetTableLocation(lITable, lCommandTable)

                    ' Verification runs after each table is replaced. Any failure ends the loop
                    ' and is reported, so later tables keep their old location.
                    pRpt.VerifyDatabase()
                End If

            Next

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' For each subreport whose name contains "subCompany.rpt" (any case), sets the Company_Tel_Fax
    ''' formula to a quoted string of the formatted company phone and fax; any error is silently
    ''' ignored.
    ''' </summary>
    Private Sub fp_PassPhone_Fax_Zip_Format(ByRef pRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument)

        Try

            Dim ls_Phone As String = ""
            Dim ls_Fax As String = ""
            Dim ls_FormulaPhoneFax As String = ""

            Dim ls_Format As String = ""
            Dim ls_Fill As String = ""

            For Each subreportDocument As ReportDocument In pRpt.Subreports
                If subreportDocument.Name.ToUpper.Contains("subCompany.rpt".ToUpper) Then

                    gp_GetCompanyCustomLabel()

                    Dim oSec As FormulaFieldDefinition
                    For Each oSec In subreportDocument.DataDefinition.FormulaFields
                        If oSec.Name.ToUpper = "Company_Tel_Fax".ToUpper Then
                            If gs_Company_CusLabels(11) <> "" Then
                                ' The last character of the custom label is treated as the digit
                                ' placeholder and turned into "#", as are "?", "&" and "0"; ".",
                                ' ",", "%" and ";" are escaped so String.Format prints them
                                ' literally. Example: "(XXX) XXX-XXXX" gives "(###) ###-####", and
                                ' phone 5551234567 prints as "(555) 123-4567".
                                ls_Fill = gs_Company_CusLabels(11).Substring(gs_Company_CusLabels(11).Length - 1, 1)
                                ls_Format = gs_Company_CusLabels(11).Replace(ls_Fill, "#").Replace("?", "#").Replace("&", "#").Replace("0", "#").Replace(".", "\.").Replace(",", "\,").Replace("%", "\%").Replace(";", "\;")
                            Else
                                ls_Format = "(###) ###-####"
                            End If

                            ' Only numeric session values go through the pattern; anything else,
                            ' such as a number with dashes, is used as stored.
                            If IsNumeric(HttpContext.Current.Session("gs_CoPhone")) Then
                                ls_Phone = String.Format("{0:" & ls_Format & "}", CType(HttpContext.Current.Session("gs_CoPhone"), Long))
                            Else
                                ls_Phone = HttpContext.Current.Session("gs_CoPhone")
                            End If


                            If gs_Company_CusLabels(12) <> "" Then
                                ls_Fill = gs_Company_CusLabels(12).Substring(gs_Company_CusLabels(12).Length - 1, 1)
                                ls_Format = gs_Company_CusLabels(12).Replace(ls_Fill, "#").Replace("?", "#").Replace("&", "#").Replace("0", "#").Replace(".", "\.").Replace(",", "\,").Replace("%", "\%").Replace(";", "\;")

                            Else
                                ls_Format = "(###) ###-####"
                            End If

                            If IsNumeric(HttpContext.Current.Session("gs_CoFax")) Then
                                ls_Fax = String.Format("{0:" & ls_Format & "}", CType(HttpContext.Current.Session("gs_CoFax"), Long))
                            Else
                                ls_Fax = HttpContext.Current.Session("gs_CoFax")
                            End If

                            ' Each part appears only when its session value is not empty, e.g. an
                            ' empty fax gives just "Tel: (555) 123-4567".
                            ls_FormulaPhoneFax = IIf(HttpContext.Current.Session("gs_CoPhone") <> "", "Tel: " & ls_Phone, "") & IIf(HttpContext.Current.Session("gs_CoFax") <> "", " Fax: " & ls_Fax, "")

                            ' The surrounding double quotes make the formula a string literal, so
                            ' the text prints exactly as built.
                            oSec.Text = """" & ls_FormulaPhoneFax & """"

                            ' Only the first matching formula in each subreport is set.
                            Exit For
                        End If
                    Next

                End If

            Next


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Any option other than "Client" looks up the employee e-mail; doubling single quotes keeps
    ''' the id inside the SQL string literal. The result is the scalar query's value.
    ''' </summary>
    Public Function gf_GetEmailAddress(ByVal selOption As String, ByVal id As String)
        Dim ls_sql As String = ""
        If selOption <> "Client" Then
            ls_sql = "SELECT EmpEmail FROM Employee WHERE Employee.EmployeeID='" & Replace(id, "'", "''") & "';"
        Else
            ls_sql = "SELECT ClientEmail FROM Client WHERE ClientID='" & Replace(id, "'", "''") & "'"
        End If

        Return gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal"))


    End Function


    ''' <summary>
    ''' The document is returned even when loading or setup fails; failures are only logged.
    ''' </summary>
    Public Function gf_LoadCheckStyle(ByVal lsReportFileName As String) As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim pRptCheck As New CrystalDecisions.CrystalReports.Engine.ReportDocument

        Try
            If lsReportFileName <> "" Then

                pRptCheck.Close()
                If pRptCheck.FileName = "" Then pRptCheck.FileName = "rassdk://" & lsReportFileName.Trim()
                pRptCheck.Load(lsReportFileName.Trim())
            End If

            Dim lspreUseinProcRAS As String = ""
            Use_in_proc_RAS(pRptCheck, lspreUseinProcRAS)

            ' The group selection keeps only data where Crystal's RecordNumber is 1, so the style
            ' report prints from a single record.
            pRptCheck.DataDefinition.GroupSelectionFormula = "RecordNumber = 1"
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False)
        End Try

        Return pRptCheck
    End Function


End Module
