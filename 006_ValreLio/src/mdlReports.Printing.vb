' Builds one Crystal report for the current web request and delivers it as a preview, an export or
' an email. It resolves the report file and checks the user's report permissions against the
' ReportList and ReportControl tables. It then loads the ReportDocument, connects its tables and
' subreports to the session database, and fills its formula fields from session values, settings
' and custom-label arrays. Finally it applies record, group and parameter filters and dispatches
' on the requested mode. State is shared through HttpContext session keys and module globals such
' as gs_ReportDir, g_ReportErrMessage and gs_Company_CusLabels. The return value is an empty
' string on the main success paths and a message text when the work stops early.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO.Compression
Imports System.Net.Mail
Imports System.Globalization
Imports System.Drawing

Imports CrystalDecisions
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Web
Imports System.Web
Imports System.Web.UI
Imports System.Math

Partial Public Module mdlReports

    ''' <summary>
    ''' Several ByRef arguments are rewritten and the caller sees the changes. ls_ReportFile becomes
    ''' the resolved full path, and PRorPV "PV" becomes "PDF" or "PVLEGACY". li_FormulaCount ends up
    ''' holding the document's own formula count, ls_SelectionFormula may gain the report's existing
    ''' selection, and lb_AppendFormula is forced False for .rpc files. Optional arguments drive
    ''' archive connections, filter parameters, email behaviour and parameter passing.
    ''' </summary>
    Function gp_PrintReportNET(ByRef PRorPV As String, ByRef ls_ReportFile As String, ByRef ls_SelectionFormula As String, ByRef li_FormulaCount As Short, ByRef ls_formulaName() As String, ByRef ls_formulaValue() As String, ByRef emailString As String, ByRef lb_AppendFormula As Boolean, Optional ByVal fs_ArchiveConnectString As String = "", Optional ByVal pShowGroupTree As Boolean = False, Optional ByVal DsFilters As DataSet = Nothing, Optional ByRef pGroupSelection As String = "", Optional ByVal pEmailNoPreview As Boolean = False, Optional ByVal pPassParameter As Boolean = False, Optional ByVal pQueryID As String = "", Optional ByVal pMemorizedRow As DataRow = Nothing, Optional ByVal InvNum As String = "", Optional ByRef pSyncSoftware As String = "", Optional ByVal OpenGlobalEmailForm As Boolean = False, Optional ByVal pParamInfo As String = "", Optional ByVal pFromStatements As Boolean = False) As String

        ' A leading backslash is guaranteed so that the later LastIndexOf("\") calls always find a
        ' separator. For example, "Sales.rpt" becomes "\Sales.rpt", and the bare Filename computed
        ' below is then "Sales.rpt".
        If Not ls_ReportFile.Contains("\") Then
            ls_ReportFile = "\" & ls_ReportFile
        End If
        ' The session value may be Nothing; that case is handled further down by reading the
        ' settings file or falling back to the application's Reports folder.
        gs_ReportDir = HttpContext.Current.Session("ReportsPath")

        Dim lb_CustomReportOption As Short
        Dim lb_IsCustomReport As Boolean
        Dim lb_CrystalVersionIsWSReportCenter As Boolean
        Dim MyReportDocument As CrystalDecisions.CrystalReports.Engine.ReportDocument

        Dim oTable As Table
        Dim oLogin As TableLogOnInfo
        Dim oLogins As TableLogOnInfos
        Dim oConnInfo As ConnectionInfo
        Dim oTables As Tables

        Dim ls_ClientID As String
        Dim ls_ClientName As String
        Dim ls_BillNum As String
        Dim ls_PayNum As String
        Dim ls_EmployeeID As String
        Dim ls_DeptID As String
        Dim li_RecNum As Integer
        Dim li_SectNum As Short
        Dim li_ObjNum As Short
        Dim lb_MyReport As Boolean
        Dim ls_FromReverse As String
        Dim ls_FromPayables As String

        Dim ls_ReportFolder As String

        Dim Filename As String = ""

        Filename = ls_ReportFile

        ' Filename keeps only the part after the last backslash. For example, "C:\R\Sales.rpt"
        ' gives index 4, so Filename is "Sales.rpt". It is matched against
        ' ReportList.ReportFileName in both security queries and in the lookup query.
        Dim intFilenameStartPoint As Int32 = Filename.LastIndexOf("\")
        Filename = Filename.Substring(intFilenameStartPoint + 1)

        '***************************
        'Check for Reporting Security
        '***************************
        Dim lsSQLCmd As String = ""
        Dim lsCounter As String
        ' The permission check runs only when session security is on and the user ID, compared in
        ' upper case, is not SUPERVISOR. Any other user must pass both count queries below.
        If HttpContext.Current.Session("gb_SecurityOn") = True And _
        HttpContext.Current.Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
            ' This counts ReportControl rows for this report that match either the user ID or the
            ' gs_EmpNSS setting name, with single quotes doubled. A non-zero count means a
            ' restriction row exists, and the user is refused.
            lsSQLCmd = "Select Count(ReportControl.EmployeeID) As CountOfEmployeeID "
            lsSQLCmd = lsSQLCmd & "FROM ReportList INNER JOIN ReportControl On ReportList.ReportID = ReportControl.ReportID "
            lsSQLCmd = lsSQLCmd + "WHERE (((ReportControl.EmployeeID)='" & Replace(HttpContext.Current.Session("gs_UserID"), "'", "''") & "'" & _
                "  OR SettingName='" & Replace(HttpContext.Current.Session("gs_EmpNSS"), "'", "''") & _
                "') AND (ReportList.ReportFileName = '" & gf_CleanString(Filename) & _
                "'));"
            ' gf_ExecuteQueryScalar returns the count as text, so the comparison is with the
            ' string "0".
            lsCounter = gf_ExecuteQueryScalar(lsSQLCmd, HttpContext.Current.Session("cnGlobal"))
            If lsCounter = "0" Then
                'check for folder security
                lsSQLCmd = "SELECT Count(ReportControl.EmployeeID) AS CountOfEmployeeID "
                ' The second query repeats the check using the full path in ls_ReportFile instead
                ' of the bare name, because a ReportList entry may be stored either way. Access
                ' continues only when both counts are "0".
                lsSQLCmd = lsSQLCmd & "FROM ReportList INNER JOIN ReportControl ON ReportList.ReportID = ReportControl.ReportID "
                lsSQLCmd = lsSQLCmd + "WHERE (((ReportControl.EmployeeID)='" & Replace(HttpContext.Current.Session("gs_UserID"), "'", "''") & "'" & _
                "  OR SettingName='" & Replace(HttpContext.Current.Session("gs_EmpNSS"), "'", "''") & _
                "') AND (ReportList.ReportFileName = '" & gf_CleanString(ls_ReportFile) & _
                "'));"
                lsCounter = gf_ExecuteQueryScalar(lsSQLCmd, HttpContext.Current.Session("cnGlobal"))
                ' The empty Then branch is the allowed case: with a zero count, execution leaves
                ' the security block and goes on to loading.
                If lsCounter = "0" Then
                Else
                    gp_PrintReportNET = "You do not have permission to view this report"
                    Exit Function
                End If
            Else
                gp_PrintReportNET = "You do not have permission to view this report"
                Exit Function
            End If
        End If

        ls_ReportFolder = ""
        ' This looks up the report's ID and display name, and uses the left join with MyReports to
        ' tell whether a MyReports row exists. It matches the bare name or the full path, and only
        ' the first returned row is read. ReportName becomes ls_ReportFolder, which later sets the
        ' title formulas and custom report labels.
        lsSQLCmd = "SELECT ReportList.ReportID,ReportName,EmployeeID FROM ReportList "
        lsSQLCmd = lsSQLCmd & "LEFT JOIN MyReports ON ReportList.ReportID=MyReports.ReportID "

        lsSQLCmd = lsSQLCmd + "WHERE ReportFileName = '" & gf_CleanString(Filename) & _
                "' OR ReportFileName='" & gf_CleanString(ls_ReportFile) & "';"
        Dim dr_SecurityCheck As IDataReader = Nothing
        Dim ls_ReportID As String = ""

        Try
            ' A failed lookup is only logged. ls_ReportFolder then stays empty, so the title
            ' formulas and the custom label step below leave the template's own text in place.
            dr_SecurityCheck = gf_ExecuteReader(lsSQLCmd, HttpContext.Current.Session("cnGlobal"))
            If dr_SecurityCheck.Read() Then
                If Not dr_SecurityCheck.Item("ReportID") Is DBNull.Value Then
                    ls_ReportID = dr_SecurityCheck.Item("ReportID").ToString
                End If
                If Not dr_SecurityCheck.Item("ReportName") Is DBNull.Value Then
                    ls_ReportFolder = dr_SecurityCheck.Item("ReportName").ToString
                End If
                If Not dr_SecurityCheck.Item("EmployeeID") Is DBNull.Value Then
                    lb_MyReport = True
                End If
            End If
            gp_CloseReader(dr_SecurityCheck)
        Catch exErr As Exception
            gp_LogExceptionHandler(exErr, False)
        Finally
            gp_CloseReader(dr_SecurityCheck)
        End Try

        ls_FromReverse = ""
        ls_FromPayables = ""

        ls_ClientID = ""
        ls_ClientName = ""
        ls_BillNum = ""
        ls_PayNum = ""
        li_RecNum = 0
        li_SectNum = 0
        li_ObjNum = 0

        ls_EmployeeID = ""
        ls_DeptID = ""

        lb_IsCustomReport = False
        ' New Crystal logon objects and a fresh ReportDocument are created for each call. In the
        ' JET branch, oLogin is later reused as the logon for every subreport table.
        oLogins = New TableLogOnInfos()
        oLogin = New TableLogOnInfo
        oConnInfo = New ConnectionInfo
        MyReportDocument = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Try
            ' Path resolution happens only when the given path does not exist as a file. A path
            ' that already exists is loaded unchanged.
            If Not System.IO.File.Exists(ls_ReportFile) Then    'check for reports at RAS if project options report path doesn't work
                Dim ls_ReportPathWithFileName As String = ""
                Dim ReportDir As String

                ' When the session gave no report directory, the ReportsPath entry is read from
                ' the APPSETTINGS section of the settings file named by gs_SettingPath.
                If gs_ReportDir Is Nothing Then
                    gs_ReportDir = ff_GetSettings("APPSETTINGS", "ReportsPath", HttpContext.Current.Session("gs_SettingPath"))
                End If
                ReportDir = gs_ReportDir


                ' The blank check uses the local ReportDir copy, but the fallback is written to
                ' gs_ReportDir. ReportPath below reads gs_ReportDir, so it picks up the
                ' application root plus "Reports".
                If ReportDir = "" Then
                    Dim Aux1 As String = System.Web.HttpRuntime.AppDomainAppPath
                    gs_ReportDir = Aux1 + "Reports"
                End If

                ' The three custom layout files override any earlier directory with the
                ' WS_ReportPath setting from the database, whatever the session or settings file
                ' said.
                If (ls_ReportFile.Contains("STANDARD_CUSTOM.RPL") Or ls_ReportFile.Contains("WALLET_CUSTOM.RPL") _
                    Or ls_ReportFile.Contains("VOUCHER_CUSTOM.RPL")) Then
                    gs_ReportDir = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "WS_ReportPath", "")
                End If

                Dim ReportPath As String = gs_ReportDir

                ' In HOST mode these custom layouts are found by plain concatenation, which works
                ' because ls_ReportFile begins with a backslash. Every other file goes through
                ' gf_GetCorrectPath with only its last "\name" segment; for example,
                ' "\Sub\Sales.rpt" passes "\Sales.rpt".
                If (HttpContext.Current.Session("Mode") = "HOST" AndAlso (ls_ReportFile.Contains("STANDARD_CUSTOM.RPL") Or ls_ReportFile.Contains("WALLET_CUSTOM.RPL") _
                    Or ls_ReportFile.Contains("VOUCHER_CUSTOM.RPL"))) Then
                    ls_ReportPathWithFileName = ReportPath + ls_ReportFile
                Else
                    ls_ReportPathWithFileName = gf_GetCorrectPath(ReportPath, ls_ReportFile.Substring(ls_ReportFile.LastIndexOf("\")))
                End If

                ' An empty resolved path means the file was not found. The multi-line message is
                ' kept in g_ReportErrMessage and also returned, and the function exits before
                ' anything is loaded.
                If ls_ReportPathWithFileName <> "" Then
                    ls_ReportFile = ls_ReportPathWithFileName
                Else
                    g_ReportErrMessage = "Application could not locate the following file" & vbLf & vbLf
                    g_ReportErrMessage = g_ReportErrMessage & ls_ReportFile & vbLf & vbLf
                    g_ReportErrMessage = g_ReportErrMessage & " Please make sure the Project or Global settings are pointing" & vbLf
                    g_ReportErrMessage = g_ReportErrMessage & " to the correct file." & vbLf & vbLf
                    gp_PrintReportNET = g_ReportErrMessage
                    Exit Function
                End If
            End If


            ' A failed Load throws to the outer Catch, which logs the error and returns the
            ' exception message as the result.
            MyReportDocument.Load(ls_ReportFile)
            ' A report with no tables cannot be bound to data, so it is closed and disposed, and
            ' the message is returned. This check also guarantees that the logon loop below
            ' assigns oLogin at least once.
            If MyReportDocument.Database.Tables.Count = 0 Then
                g_ReportErrMessage = "This Report cannot be previewed as it has no tables."
                gp_PrintReportNET = g_ReportErrMessage
                MyReportDocument.Close()
                MyReportDocument.Dispose()
                Exit Function
            End If
            ' For non-JET providers, connection setup is delegated to Use_in_proc_RAS with the
            ' archive string. When the FromCheckAlignment session flag is True, the group
            ' selection is narrowed to RecordNumber = 1.
            If HttpContext.Current.Session("gs_DataProvider") <> "JET" Then
                Use_in_proc_RAS(MyReportDocument, fs_ArchiveConnectString)

                If Not HttpContext.Current.Session("FromCheckAlignment") Is Nothing Then
                    If HttpContext.Current.Session("FromCheckAlignment") = True Then
                        MyReportDocument.DataDefinition.GroupSelectionFormula = "RecordNumber = 1"
                    End If
                End If
            Else
                ' For JET, ServerName is the session DBName. When an archive connect string is
                ' given, ".mdb" in that name is replaced with ".ar8". In both cases the password
                ' is the session password with a line-feed character in front.
                With oConnInfo
                    If fs_ArchiveConnectString = "" Then
                        .ServerName = HttpContext.Current.Session("DBName")
                        .Password = ControlChars.Lf + HttpContext.Current.Session("Password")
                    Else
                        .ServerName = HttpContext.Current.Session("DBName").Replace(".mdb", ".ar8")
                        .Password = ControlChars.Lf + HttpContext.Current.Session("Password")
                    End If
                End With

                'set report login info
                oTables = MyReportDocument.Database.Tables
                ' Every main-report table gets the same ConnectionInfo. After the loop, oLogin
                ' holds the last table's LogOnInfo with that connection attached.
                For Each oTable In oTables
                    oLogin = oTable.LogOnInfo
                    oLogin.ConnectionInfo = oConnInfo
                    oTable.ApplyLogOnInfo(oLogin)
                Next

                Dim oSubReport As SubreportObject
                Dim mySubReportDocument As ReportDocument

                ' Every section's objects are scanned for subreports. Each one is opened by name
                ' and all its tables receive oLogin from the loop above, so subreports connect to
                ' the same database as the main report.
                mySubReportDocument = New ReportDocument()
                For sect As Integer = 0 To MyReportDocument.ReportDefinition.Sections.Count - 1
                    For ro As Integer = 0 To MyReportDocument.ReportDefinition.Sections(sect).ReportObjects.Count - 1
                        With MyReportDocument.ReportDefinition.Sections(sect)
                            If .ReportObjects(ro).Kind = CrystalDecisions.Shared.ReportObjectKind.SubreportObject Then
                                oSubReport = CType(.ReportObjects(ro), SubreportObject)
                                mySubReportDocument = oSubReport.OpenSubreport(oSubReport.SubreportName)
                                For iCount As Integer = 0 To mySubReportDocument.Database.Tables.Count - 1
                                    mySubReportDocument.Database.Tables(iCount).ApplyLogOnInfo(oLogin)
                                Next
                            End If
                        End With
                    Next
                Next
            End If


            ' Among the top-level report objects, only the first field bound to the
            ' {@REPORT_TITLE} or {@LABEL_REPORT} formula is restyled. It gets a fixed RGB colour,
            ' no border lines and no drop shadow, and Exit For stops the scan at that first match.
            For iCount As Integer = 0 To MyReportDocument.ReportDefinition.ReportObjects.Count - 1
                If TypeOf (MyReportDocument.ReportDefinition.ReportObjects(iCount)) Is CrystalDecisions.CrystalReports.Engine.FieldObject Then
                    Dim myFieldObject As FieldObject = MyReportDocument.ReportDefinition.ReportObjects(iCount)
                    If myFieldObject.DataSource.FormulaName.ToUpper = "{@REPORT_TITLE}" Or myFieldObject.DataSource.FormulaName.ToUpper = "{@LABEL_REPORT}" Then
                        myFieldObject.Color = Color.FromArgb(24, 149, 175)
                        myFieldObject.Border.BottomLineStyle = CrystalDecisions.Shared.LineStyle.NoLine
                        myFieldObject.Border.TopLineStyle = CrystalDecisions.Shared.LineStyle.NoLine
                        myFieldObject.Border.LeftLineStyle = CrystalDecisions.Shared.LineStyle.NoLine
                        myFieldObject.Border.RightLineStyle = CrystalDecisions.Shared.LineStyle.NoLine
                        myFieldObject.Border.HasDropShadow = False
                        Exit For
                    End If
                End If
            Next

            ' Custom labels tied to the report name are applied only when the lookup found a
            ' ReportName.
            If ls_ReportFolder <> "" Then
                gp_ApplyCustomLabels_ReportName(ls_ReportFolder)
            End If


            Dim li_Count As Short

            ' Caller-supplied formulas are set by name from the parallel arrays. A name the report
            ' lacks, or arrays shorter than li_FormulaCount, raise inside the inner Try and that
            ' entry is silently skipped.
            If li_FormulaCount > 0 Then
                For li_Count = 0 To li_FormulaCount - 1
                    Try
                        MyReportDocument.DataDefinition.FormulaFields(ls_formulaName(li_Count)).Text = ls_formulaValue(li_Count)
                    Catch exErr As Exception
                    End Try
                Next
            End If

            Dim li_FormulaPos As Short
            Dim ls_CurFormulaName As String
            Try

                ' li_FormulaCount is ByRef, so from here on the caller's variable holds the
                ' document's total formula count, not the number of values it passed in.
                li_FormulaCount = MyReportDocument.DataDefinition.FormulaFields.Count
                lb_CrystalVersionIsWSReportCenter = False

                ' Every formula field is matched by its upper-cased name against the known cases.
                ' A failure in one case is logged and the loop moves on. Continue For leaves that
                ' formula's template text unchanged.
                For li_FormulaPos = 0 To li_FormulaCount - 1
                    ls_CurFormulaName = MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Name
                    Try
                        Select Case UCase(ls_CurFormulaName)
                            Case "STANDARDFOOTER"
                                ' Crystal string formulas need the text wrapped in double quotes,
                                ' which is why each value is surrounded by """". The year comes
                                ' from the server clock at print time.
                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & HttpContext.Current.Session("gs_MyProductName") & " Standard Report Copyright © " & Date.Now.Year & " BRINOMEX Software, Inc."""
                            Case "BRINOMEX_INVOICE_LABEL"
                                Dim lsInvLabel As String = ""
                                gp_GetCompanyCustomLabel()
                                ' Outside the en-AU and en-NZ cultures, custom label slot 15 is
                                ' used only when it is non-empty. In those two cultures, a blank
                                ' label or "INVOICE" in any case becomes "TAX INVOICE", and any
                                ' other value is used as given.
                                If CultureInfo.CurrentCulture.Name <> "en-AU" And CultureInfo.CurrentCulture.Name <> "en-NZ" Then
                                    If gs_Company_CusLabels(15) = "" Then Continue For
                                    lsInvLabel = gs_Company_CusLabels(15)
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & lsInvLabel & """"
                                Else
                                    If gs_Company_CusLabels(15).ToUpper = "INVOICE" Or gs_Company_CusLabels(15) = "" Then
                                        MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & "TAX INVOICE" & """"
                                    Else
                                        lsInvLabel = gs_Company_CusLabels(15)
                                        MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & lsInvLabel & """"
                                    End If
                                End If

                            Case "PHONEFORMAT"
                                Dim lsPhoneFormat As String = ""
                                gp_GetCompanyCustomLabel()
                                If gs_Company_CusLabels(11) <> "" Then
                                    ' The last character of the stored format is taken as its
                                    ' placeholder, and every occurrence is replaced with "x". For
                                    ' example, "(###) ###-####" has placeholder "#" and gives
                                    ' "(xxx) xxx-xxxx", which is also the default when slot 11 is
                                    ' empty.
                                    Dim lsOriginalFaxLayoutPlaceHolder As String = gs_Company_CusLabels(11).Substring(gs_Company_CusLabels(11).Length - 1, 1)
                                    lsPhoneFormat = gs_Company_CusLabels(11).Replace(lsOriginalFaxLayoutPlaceHolder, "x")
                                Else
                                    lsPhoneFormat = "(xxx) xxx-xxxx"
                                End If
                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & lsPhoneFormat & """"

                            Case "COMPANY_TEL_FAX"
                                Dim ls_Fmt As String = ""
                                Dim lsSecondPhoneDisplay As String = ""
                                Dim lsFullDisplay As String = ""
                                Dim lsOrigointalFaxPlaceHolder As String = ""
                                gp_GetCompanyCustomLabel()

                                ' A template whose formula text references {@PhoneFormat} gets
                                ' format masks built from slots 11 and 12. Otherwise the real
                                ' phone and fax numbers are read from the Company table and
                                ' formatted.
                                If MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text.Contains("{@PhoneFormat}") Then
                                    If gs_Company_CusLabels(11) <> "" Then
                                        lsOrigointalFaxPlaceHolder = gs_Company_CusLabels(11).Substring(gs_Company_CusLabels(11).Length - 1, 1)
                                        ls_Fmt = gs_Company_CusLabels(11).Replace(lsOrigointalFaxPlaceHolder, "x")
                                    Else
                                        ls_Fmt = "(xxx) xxx-xxxx"
                                    End If


                                    If gs_Company_CusLabels(12) <> "" Then
                                        lsOrigointalFaxPlaceHolder = gs_Company_CusLabels(12).Substring(gs_Company_CusLabels(12).Length - 1, 1)
                                        lsSecondPhoneDisplay = gs_Company_CusLabels(12).Replace(lsOrigointalFaxPlaceHolder, "x")
                                    Else
                                        lsSecondPhoneDisplay = "(xxx) xxx-xxxx"
                                    End If


                                    ' Each part appears only when the matching session phone or
                                    ' fax value is non-empty. For example, with a phone set and no
                                    ' fax, the result is "Tel: (xxx) xxx-xxxx". IIf evaluates both
                                    ' branches, but both are plain strings here.
                                    lsFullDisplay = IIf(HttpContext.Current.Session("gs_CoPhone") <> "", "Tel: " & ls_Fmt, "") & IIf(HttpContext.Current.Session("gs_CoFax") <> "", " Fax: " & lsSecondPhoneDisplay, "")


                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & lsFullDisplay & """"
                                Else
                                    ' Only the first Company row is read, once for the phone and
                                    ' once for the fax, and each is prefixed by FormatPhoneNumber.
                                    Dim lsCoPhone As String = gf_ExecuteQueryScalar("SELECT Top 1 CoPhone FROM Company;", HttpContext.Current.Session("cnGlobal"))
                                    lsCoPhone = FormatPhoneNumber(lsCoPhone, "Tel: ")
                                    Dim lsCoFax As String = gf_ExecuteQueryScalar("SELECT Top 1 CoFAx FROM Company;", HttpContext.Current.Session("cnGlobal"))
                                    lsCoFax = FormatPhoneNumber(lsCoFax, "  Fax: ")
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & lsCoPhone & lsCoFax & """"
                                End If
                            Case "GS_USERID"
                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & HttpContext.Current.Session("gs_UserID") & """"

                                'get weekend and custom payroll information


                            Case "GETFIRSTDAY"

                                Dim lsFirstDayOfWeek As String = ""
                                ' The setting defaults to DayNames(0) of the current culture. A
                                ' stored value that is blank or only spaces is also replaced by
                                ' that first day name.
                                lsFirstDayOfWeek = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "WEEK_WEEKBEGINDAY", CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0))
                                Dim lasWeekDays As String() = CultureInfo.CurrentCulture.DateTimeFormat.DayNames
                                If lsFirstDayOfWeek.Trim = "" Then lsFirstDayOfWeek = lasWeekDays(0)
                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & lsFirstDayOfWeek & """"

                            Case "GETFIRSTDAYBIWEEKLY"
                                Dim lsFirstDayOfBiWeekly As String = ""
                                lsFirstDayOfBiWeekly = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "BIWEEKLY_BIWEEKLYSTARTDAY", CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0))
                                ' The biweekly start day falls back to the literal "SUNDAY" rather
                                ' than a culture day name when the setting comes back empty.
                                If lsFirstDayOfBiWeekly = "" Then lsFirstDayOfBiWeekly = "SUNDAY"
                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & lsFirstDayOfBiWeekly & """"

                            Case "NUMOFDECPLACES"
                                ' The number of decimal places is numeric, so it is assigned
                                ' without quotes so that Crystal reads it as a number formula.
                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = HttpContext.Current.Session("DecimalPlacesForAmounts")
                            Case "CUSTOM_GENCOMP"
                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & HttpContext.Current.Session("gs_DefaultGENCOMP") & """"
                            Case "CUSTOM_GENHOL"
                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & HttpContext.Current.Session("gs_DefaultGENHOL") & """"
                            Case "CUSTOM_GENSICK"
                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & HttpContext.Current.Session("gs_DefaultGENSICK") & """"
                            Case "CUSTOM_GENVAC"
                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & HttpContext.Current.Session("gs_DefaultGENVAC") & """"
                            Case "CONAME"
                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & HttpContext.Current.Session("gs_CoName") & """"
                            Case "COADDRESS"
                                ' A second address line is added after a comma only when it is
                                ' non-empty, giving for example "12 Main St, Suite 4".
                                If HttpContext.Current.Session("gs_CoAddress2") <> "" Then
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & HttpContext.Current.Session("gs_CoAddress") & ", " & HttpContext.Current.Session("gs_CoAddress2") & """"
                                Else
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & HttpContext.Current.Session("gs_CoAddress") & """"
                                End If
                            Case "COMPANY_STATE_ZIP"
                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & HttpContext.Current.Session("gs_CoCity") & ", " & HttpContext.Current.Session("gs_CoState") & " " & HttpContext.Current.Session("gs_CoZip") & """"
                            Case "LABEL_COOTHER4"
                                gp_GetCompanyCustomLabel()
                                Dim ls_ListValue As String = ""
                                ' Label slot 4 is shown only when it is non-blank and not the
                                ' default text "Custom 4". A colon is appended; otherwise the
                                ' formula becomes an empty string.
                                If gs_Company_CusLabels(4).Trim <> "" And gs_Company_CusLabels(4).Trim <> "Custom 4" Then
                                    ls_ListValue = gs_Company_CusLabels(4) & ":"
                                End If
                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & ls_ListValue & """"

                            Case "PAYMENT_LINK_URL"
                                ' This case writes the Payment_Link_Display and Payment_Link_URL
                                ' formulas by name. When the card flag is 0, a PayPal link is
                                ' built if PayPal is enabled with an account email; otherwise both
                                ' formulas are blanked. When the PayPal flag is non-zero, Continue
                                ' For ends the case. Otherwise a card link is built if the card
                                ' flag is on with an account email, and both formulas are blanked
                                ' if not.
                                If HttpContext.Current.Session("gi_ShowCCOnInvoices") = 0 Then
                                    If HttpContext.Current.Session("gi_ShowPayPalOnInvoices") = 0 Or HttpContext.Current.Session("gs_PayPalAccountEmail") = "" Then
                                        MyReportDocument.DataDefinition.FormulaFields("Payment_Link_Display").Text = """" & """"
                                        MyReportDocument.DataDefinition.FormulaFields("Payment_Link_URL").Text = """" & """"
                                    Else
                                        gp_CreatePayPal_PaymentLinkURL()
                                        MyReportDocument.DataDefinition.FormulaFields("Payment_Link_URL").Text = """" & HttpContext.Current.Session("gs_Payment_Link_URL") & """"
                                    End If
                                End If
                                If HttpContext.Current.Session("gi_ShowPayPalOnInvoices") <> 0 Then
                                    Continue For
                                Else
                                    If HttpContext.Current.Session("gi_ShowCCOnInvoices") = 0 Or HttpContext.Current.Session("gs_CCAccountEmail") = "" Then
                                        MyReportDocument.DataDefinition.FormulaFields("Payment_Link_Display").Text = """" & """"
                                        MyReportDocument.DataDefinition.FormulaFields("Payment_Link_URL").Text = """" & """"
                                    Else
                                        gp_CreatePlugNPay_PaymentLinkURL()
                                        MyReportDocument.DataDefinition.FormulaFields("Payment_Link_URL").Text = """" & HttpContext.Current.Session("gs_Payment_Link_URL") & """"
                                    End If
                                End If

                            Case "BRINOMEX_SHOW_BT_LABEL"
                                Dim ls_ShowBT As String = ""
                                ' The setting is normalised to a formula string. "", "0" and
                                ' "FALSE" become "FALSE", and "1", "-1" and "TRUE" become "TRUE".
                                ' Any other value passes through upper-cased.
                                ls_ShowBT = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "FRMBILLREV_BILLINGTHROUGH", "False").ToUpper

                                If ls_ShowBT = "" Or ls_ShowBT = "0" Or ls_ShowBT = "FALSE" Then
                                    ls_ShowBT = "FALSE"
                                End If

                                If ls_ShowBT = "1" Or ls_ShowBT = "-1" Or ls_ShowBT = "TRUE" Then
                                    ls_ShowBT = "TRUE"
                                End If

                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & ls_ShowBT & """"

                            Case "BRINOMEX_FILTERS"
                                Dim ls_Filters As String = ""
                                ' The filter description is built from the selection formula and
                                ' the filter DataSet. A formula that is Nothing or blank produces
                                ' an empty quoted string.
                                If Not ls_SelectionFormula Is Nothing Then
                                    If ls_SelectionFormula.Trim <> "" Then
                                        ls_Filters = gp_MakeFilterString(ls_SelectionFormula, DsFilters)
                                    Else
                                        ls_Filters = ""
                                    End If
                                End If

                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & ls_Filters & """"

                            Case "LABEL_COTAX_ID"
                                Dim ls_ListValue As String = ""
                                ' This case does not call gp_GetCompanyCustomLabel itself, so it
                                ' reads whatever gs_Company_CusLabels held from an earlier call.
                                ' An empty slot 16 leaves the template text as it is.
                                If gs_Company_CusLabels(16) <> "" Then
                                    ls_ListValue = gs_Company_CusLabels(16) & ":"
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & ls_ListValue & """"
                                Else
                                    Continue For
                                End If


                            Case "LABEL_EMP_SSN"
                                ' The employee SSN caption comes from the custom-label settings
                                ' with "SSN" as the default. Only an empty result skips the
                                ' formula; otherwise a colon is appended, for example "SSN:".
                                Dim ls_ListValue As String = gf_GetSingleCustomLabelSetting("Employee", "SSN Label", "cFieldCaption", "SSN")
                                If ls_ListValue = "" Then
                                    Continue For
                                Else
                                    ls_ListValue = ls_ListValue & ":"
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & ls_ListValue & """"
                                End If
                            Case "LABEL_CLIENT_FEDID"
                                Dim ls_ListValue As String = gf_GetSingleCustomLabelSetting("Client", "FedID Label", "cFieldCaption", "FedID")
                                If ls_ListValue = "" Then
                                    Continue For
                                Else
                                    ls_ListValue = ls_ListValue & ":"
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & ls_ListValue & """"
                                End If
                            Case "TAXIDFORMAT"
                                Dim lsTaxIDFormat As String = ""
                                gp_GetCompanyCustomLabel()
                                If gs_Company_CusLabels(17) <> "" Then
                                    Dim lsOriginalTaxIDLayoutPlaceHolder As String = ""

                                    lsOriginalTaxIDLayoutPlaceHolder = gs_Company_CusLabels(17).Substring(gs_Company_CusLabels(17).Length - 1, 1)
                                    lsTaxIDFormat = gs_Company_CusLabels(17).Replace(lsOriginalTaxIDLayoutPlaceHolder, "x")
                                Else
                                    lsTaxIDFormat = "(xxx) xxx-xxxx"
                                End If
                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & lsTaxIDFormat & """"

                            Case "REPORT_TITLE", "LABEL_REPORT"
                                ' The report title formulas take the ReportName found in
                                ' ReportList. When the lookup found nothing, the title designed
                                ' into the template is kept.
                                If ls_ReportFolder = "" Then
                                    Continue For
                                Else
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & ls_ReportFolder & """"
                                End If
                            Case "LABEL_TC_CUSTOM1"
                                ' Each Time Entry, Expense Log, PO and B-Hrs caption is used only
                                ' when its custom-label setting is non-empty. The empty default
                                ' means an unset caption keeps the template's own wording.
                                Dim lbOTHER1 As String = gf_GetSingleCustomLabelSetting("Time Entry", "Other1", "cFieldCaption", "")
                                If lbOTHER1 = "" Then
                                    Continue For
                                Else
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & lbOTHER1 & """"
                                End If
                            Case "LABEL_TC_CUSTOM2"
                                Dim lbOTHER2 As String = gf_GetSingleCustomLabelSetting("Time Entry", "Other2", "cFieldCaption", "")
                                If lbOTHER2 = "" Then
                                    Continue For
                                Else
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & lbOTHER2 & """"
                                End If
                            Case "LABEL_TC_CUSTOM3"
                                Dim lbOTHER3 As String = gf_GetSingleCustomLabelSetting("Time Entry", "Other3", "cFieldCaption", "")
                                If lbOTHER3 = "" Then
                                    Continue For
                                Else
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & lbOTHER3 & """"
                                End If
                            Case "LABEL_EL_CUSTOM1"
                                Dim lbOTHER1 As String = gf_GetSingleCustomLabelSetting("Expense Log", "Other1", "cFieldCaption", "")
                                If lbOTHER1 = "" Then
                                    Continue For
                                Else
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & lbOTHER1 & """"
                                End If
                            Case "LABEL_EL_CUSTOM2"
                                Dim lbOTHER2 As String = gf_GetSingleCustomLabelSetting("Expense Log", "Other2", "cFieldCaption", "")
                                If lbOTHER2 = "" Then
                                    Continue For
                                Else
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & lbOTHER2 & """"
                                End If
                            Case "LABEL_EL_CUSTOM3"
                                Dim lbOTHER3 As String = gf_GetSingleCustomLabelSetting("Expense Log", "Other3", "cFieldCaption", "")
                                If lbOTHER3 = "" Then
                                    Continue For
                                Else
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & lbOTHER3 & """"
                                End If
                            Case "LABEL_PO_#"
                                Dim ls_PONumber As String = gf_GetSingleCustomLabelSetting("Project", "PO Number", "cFieldCaption", "")
                                If ls_PONumber = "" Then
                                    Continue For
                                Else
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & ls_PONumber & """"
                                End If
                            Case "REPORT_CURRENCY"
                                Dim strReportCurrencySymbol As String = ""
                                ' The currency symbol of the current culture is quoted as a string
                                ' formula, for example "$" or "€".
                                strReportCurrencySymbol = """" & CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol & """"
                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = strReportCurrencySymbol
                            Case "NUMOFDECPLACESRATE"
                                Dim ldNumDecimalPlacesRate As Decimal

                                ' The setting defaults to 2 and passes through Decimal. CInt then
                                ' rounds it, using banker's rounding at .5, and the integer is
                                ' assigned as unquoted formula text.
                                ldNumDecimalPlacesRate = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "MISC_DECIMAL_PLACES_RATE", 2)
                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = CInt(ldNumDecimalPlacesRate)
                            Case "NUMOFDECPLACESUNITS"
                                Dim ldNumDecimalPlacesUnits As Decimal
                                ldNumDecimalPlacesUnits = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "MISC_DECIMAL_PLACES_UNITS", 2)
                                MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = CInt(ldNumDecimalPlacesUnits)
                            Case "LABEL_CHECK"
                                gp_GetCompanyCustomLabel()
                                Dim ls_CheckPrintedTitle As String = gs_Company_CusLabels(21)
                                If ls_CheckPrintedTitle = "" Then
                                    Continue For
                                Else
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & ls_CheckPrintedTitle & """"
                                End If
                            Case "BRINOMEX_SHOWCOST_PROJECTACCOUNTSTAB"
                                ' When the user's security setting allows cost, the template's
                                ' formula is kept. Otherwise the formula is set to False so the
                                ' report can hide cost values. The later cases convert their
                                ' setting with CType to Boolean before the same test.
                                Dim lbCostAllowed As Boolean = gf_GetSingleSecuritySetting(SecurityModuleID.Project, 16)
                                If lbCostAllowed Then
                                    Continue For
                                Else
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = False
                                End If
                            Case "BRINOMEX_SHOWCOST_EMPLOYEEPERFORMANCETAB"
                                Dim lbCostAllowed As String = gf_GetSingleSecuritySetting(SecurityModuleID.Employee, 13)
                                If CType(lbCostAllowed, Boolean) Then
                                    Continue For
                                Else
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = False
                                End If
                            Case "BRINOMEX_SHOWCOST_VENDORACCOUNTSTAB"
                                Dim lbCostAllowed As String = gf_GetSingleSecuritySetting(SecurityModuleID.Vendor, 14)
                                If CType(lbCostAllowed, Boolean) Then
                                    Continue For
                                Else
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = False
                                End If
                            Case "BRINOMEX_SHOWCOST_CLIENTACCOUNTSTAB"
                                Dim lbCostAllowed As String = gf_GetSingleSecuritySetting(SecurityModuleID.Client, 16)
                                If CType(lbCostAllowed, Boolean) Then
                                    Continue For
                                Else
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = False
                                End If
                            Case "LABEL_B-HRS"
                                Dim ls_B_Hrs As String = gf_GetSingleCustomLabelSetting("Time Entry", "B-Hrs", "cFieldCaption", "")
                                If ls_B_Hrs = "" Then
                                    Continue For
                                Else
                                    MyReportDocument.DataDefinition.FormulaFields(li_FormulaPos).Text = """" & ls_B_Hrs & """"
                                End If
                            Case "CHANGE_COMMAND"
                                ' The command-object rewrite only runs for the SQL provider; for
                                ' any other provider this formula is left as designed.
                                If Not HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then Continue For
                                gp_UpdateCommandObjectSQL(MyReportDocument, fs_ArchiveConnectString)
                            Case Else
                                ' lb_CustomReportOption is never assigned in this function and
                                ' stays 0, so Not gives True and fp_LoadCustomLabelArrays runs for
                                ' every formula that matches no case above.
                                If Not lb_CustomReportOption Then fp_LoadCustomLabelArrays()
                                Dim li_FormulaID As Short = -5

                                ' Array.IndexOf is case-sensitive, so only upper-case entries in
                                ' gs_FormulaName can match the upper-cased name. A result of -1
                                ' means no match and the formula is left alone.
                                li_FormulaID = Array.IndexOf(gs_FormulaName, UCase(ls_CurFormulaName), 0)
                                If li_FormulaID >= 0 Then
                                    MyReportDocument.DataDefinition.FormulaFields(gs_FormulaName(li_FormulaID)).Text = """" & gs_FormulaValue(li_FormulaID) & """"
                                End If
                        End Select
                    Catch ex As Exception
                        gp_LogExceptionHandler(ex, False)
                    End Try

                Next

            Catch exErr As Exception
                gp_LogExceptionHandler(exErr, False)
            End Try

            ' Phone, fax and zip formats are applied after all formula text is final.
            ' VerifyDatabase then checks the report against its data source before any selection
            ' formula is attached.
            fp_PassPhone_Fax_Zip_Format(MyReportDocument)
            MyReportDocument.VerifyDatabase()

            Dim ls_existSel As String = ""
            Dim ls_ReportNameCopy As String = ""

            ' Files ending in .rpc, compared in upper case, never merge their stored record
            ' selection. lb_AppendFormula is ByRef, so the caller's flag is cleared too.
            If ls_ReportFile.ToUpper.EndsWith(".RPC") Then
                lb_AppendFormula = False
            End If

            ' When appending, the report's stored selection has line feeds, carriage returns and
            ' null characters removed, and is then ANDed after the new formula. For example,
            ' "{A.x}=1" with a stored "{B.y}>0" becomes "{A.x}=1 AND ({B.y}>0 )". The combined
            ' text is written back to the caller's ls_SelectionFormula.
            If ls_SelectionFormula <> "" Then
                If lb_AppendFormula Then
                    ls_ReportNameCopy = ""
                    ls_existSel = MyReportDocument.DataDefinition.RecordSelectionFormula

                    ls_existSel = CStr(Trim(ls_existSel)) & ""

                    If ls_existSel <> " " Then
                        ls_ReportNameCopy = ls_existSel & ""
                        ls_ReportNameCopy = ls_ReportNameCopy.Replace(vbLf, "")
                        ls_ReportNameCopy = ls_ReportNameCopy.Replace(vbCr, "")
                        ls_ReportNameCopy = ls_ReportNameCopy.Replace(vbNullChar, "")
                    End If
                    If Trim(ls_ReportNameCopy) = "" Or Trim(ls_ReportNameCopy) = vbNullChar Then

                    Else
                        If Len(ls_SelectionFormula) > 0 Then
                            ls_SelectionFormula = ls_SelectionFormula & " AND " & "(" & ls_ReportNameCopy & " )"
                        Else
                            ls_SelectionFormula = ls_ReportNameCopy
                        End If
                    End If
                End If
                ' Sync-software filters are applied to the final selection before it is assigned,
                ' so they can see the merged formula.
                If pSyncSoftware <> "" Then fp_ApplySyncFilters_ReportTemplates(ls_SelectionFormula, MyReportDocument, pSyncSoftware)
                MyReportDocument.DataDefinition.RecordSelectionFormula = ls_SelectionFormula
            End If

            ' Filter values from the DataSet are passed to the report as parameters. When
            ' gp_SetParameters_RASAPI returns False, the document and DataSet are released, a
            ' JavaScript alert is written to the response, and the function returns. Under Option
            ' Strict Off, the Boolean False reaches the caller as the string "False".
            If Not DsFilters Is Nothing Then
                If gp_SetParameters_RASAPI(MyReportDocument, DsFilters) = False Then
                    DsFilters.Dispose()
                    MyReportDocument.Dispose()
                    MyReportDocument.Close()
                    Dim message As String = ""
                    message = HttpContext.Current.Session("gs_MyProductName") + " enforces a limit of 250 discrete items for Reports filtering on a MS Access database. \n"
                    message += "To view this report, either decrease the number of filters selected or upsize to a MS SQL Server database.\n \n"
                    message += "For further information on how to upsize to a MS SQL Server database, please call (555) 010-0199 or send an email to support@vendor.example"
                    Web.HttpContext.Current.Response.Write("<script language=Javascript> alert('" + message + "'); </script>")

                    Return False
                End If
            End If

            ' The caller's group selection is ANDed onto any group formula already in the report.
            ' For example, an existing "A" and a new "B" give "A AND B".
            If pGroupSelection <> "" Then
                If MyReportDocument.DataDefinition.GroupSelectionFormula <> "" Then
                    MyReportDocument.DataDefinition.GroupSelectionFormula = MyReportDocument.DataDefinition.GroupSelectionFormula & " AND " & pGroupSelection
                Else
                    MyReportDocument.DataDefinition.GroupSelectionFormula = pGroupSelection
                End If
            End If

            ' Currency symbols and cost-rate security are applied before the home-currency step.
            ' That step reports through blnStatementHomeCurrencyExists, which later decides
            ' whether the document is kept open.
            gp_SetCurrencySymbols(MyReportDocument)
            fp_ApplyCostRateSecurity_ReportTemplates(MyReportDocument)
            Dim blnCheckForSubreport As Boolean = False
            Dim mySubReportObject As CrystalDecisions.ReportAppServer.ReportDefModel.SubreportObject = Nothing

            Dim blnStatementHomeCurrencyExists As Boolean
            fp_ApplyHomeCurrency_ReportTemplates(MyReportDocument, blnCheckForSubreport, mySubReportObject, blnStatementHomeCurrencyExists)

            'this is for esc report formatting for hours/units

            If MyReportDocument.FileName.ToUpper.EndsWith(".RPC") Then
                ' Files ending in .rpc get Finnish adjustments only under the fi-FI culture. The
                ' subreport flag and object are reset before the decimal-character update so that
                ' values left by the home-currency step are not carried over.
                If CultureInfo.CurrentCulture.Name = "fi-FI" Then gp_AdaptFinnishInvoices(MyReportDocument)
                blnCheckForSubreport = False
                mySubReportObject = Nothing
                fp_UpdateHoursUnitsDecimalCharacter_InvoiceTemplates(MyReportDocument, blnCheckForSubreport, mySubReportObject)
                gp_WSSpecific_MemoSectionFormating(MyReportDocument)
            End If

            ' A plain preview request is resolved here. A result of 0 from
            ' fp_CheckParametrizedReport selects the PDF path; any other result selects the legacy
            ' viewer. PRorPV is ByRef, so the caller learns which path was taken.
            If PRorPV = "PV" Then
                'check for formula field formatting
                Dim retCheck As Short
                retCheck = fp_CheckParametrizedReport(MyReportDocument)
                If retCheck = 0 Then
                    PRorPV = "PDF"
                Else
                    PRorPV = "PVLEGACY"
                End If
            End If

            If pParamInfo <> "" Then fp_PassParameters(MyReportDocument, pParamInfo)

            ' "PR" does nothing here and falls through to the cleanup. "PVLEGACY" hands the live
            ' document to the session for the viewer and returns without closing it.
            Select Case UCase(Trim(PRorPV))
                Case "PR"
                Case "PVLEGACY"
                    HttpContext.Current.Session("currentReport") = MyReportDocument
                    Return String.Empty
                Case "EMAIL", "EMAILPDF", "EMAILEXCEL", "EMAILWORD"
                    Dim exportOptions As New MicrosoftMailDestinationOptions
                    Dim RecipientAry() As String = Nothing
                    Dim ls_ReceiptAddress As String = ""
                    Dim ls_BodyContent As String = ""

                    ' emailString is tab-separated, with field 0 as the recipient address and
                    ' field 2 as the body. For example, three fields give an array of length 3.
                    ' Any non-zero Length counts as True, and splitting an empty string still
                    ' yields one empty field.
                    RecipientAry = Split(emailString, ControlChars.Tab)
                    If RecipientAry.Length Then ls_ReceiptAddress = RecipientAry(0)
                    If RecipientAry.Length > 2 Then ls_BodyContent = RecipientAry(2)

                    ' The no-preview path needs both the flag and a recipient. The array is grown
                    ' to five slots, keeping its values, so that slot 4 can hold the user's CC
                    ' setting. Slots 2 and 3 may be filled from the email elements below.
                    If pEmailNoPreview And ls_ReceiptAddress <> "" Then
                        ReDim Preserve RecipientAry(4)
                        RecipientAry(4) = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "EMAIL_CCMAILTO", "", True, HttpContext.Current.Session("gs_UserID"))

                        Dim emailArray(3) As String
                        Dim strModuleCode As String = ""
                        Dim reportNameCopy As String = ""
                        Dim TChar As Char = "="
                        Dim strExtraInfo As String = ""

                        ' For .rpc files, the extra info is the text after the first "=" in the
                        ' first "AND"-separated piece of the upper-cased record selection. For
                        ' example, "{INV.NUM} = 'A12' AND {X}>0" gives " 'A12' ". It is taken only
                        ' when the split yields more than one piece.
                        If MyReportDocument.FileName.ToUpper.EndsWith(".RPC") Then
                            strModuleCode = "INVOICE"
                            Dim stringSeparators1 As String() = New String(0) {}
                            stringSeparators1(0) = "AND"
                            If MyReportDocument.RecordSelectionFormula.ToUpper.Split(stringSeparators1, StringSplitOptions.RemoveEmptyEntries).Length > 1 Then
                                If MyReportDocument.RecordSelectionFormula.ToUpper.Split(stringSeparators1, StringSplitOptions.RemoveEmptyEntries)(0).Split(TChar).Length > 1 Then
                                    strExtraInfo = MyReportDocument.RecordSelectionFormula.ToUpper.Split(stringSeparators1, StringSplitOptions.RemoveEmptyEntries)(0).Split(TChar)(1)
                                End If
                            End If
                        Else
                            ' Other reports get their module code from a substring of the file
                            ' name. Anything not recognised is sent as a generic REPORT.
                            If ls_ReportFile.Contains("Invoice Payment Details.rpl") Then
                                strModuleCode = "PAYMENT"
                            ElseIf ls_ReportFile.Contains("Employee Allocation Units Summary.rpt") Then
                                strModuleCode = "ALLOCATE"
                            Else
                                strModuleCode = "REPORT"
                            End If
                        End If
                        emailArray = gf_BuildEmailElements(strModuleCode, strExtraInfo, ls_SelectionFormula)

                        ' In Visual Basic, a string compared with Nothing also equals "" in this
                        ' test. So only non-empty elements overwrite slot 2 or slot 3 or set the
                        ' report name.
                        If emailArray(0) <> Nothing Then RecipientAry(2) = emailArray(0)
                        If emailArray(1) <> Nothing Then reportNameCopy = emailArray(1)
                        If emailArray(2) <> Nothing Then RecipientAry(3) = emailArray(2)

                        Dim collReports As New ArrayList
                        collReports.Add(MyReportDocument)

                        ' An invoice on the single-email, no-preview path is not sent when
                        ' FromBatch is not "Other". Instead, the recipients go to session
                        ' EmailVars and the open document is queued in g_ReportObject_SWP for a
                        ' later combined send. The "Other" batch sends at once and sets
                        ' NoPreviewOther. All these returns leave the document open.
                        If strModuleCode.ToString.ToUpper = "INVOICE" Then
                            If Not HttpContext.Current.Session("gbAttachInvtoSingleEmail") Is Nothing Then
                                If HttpContext.Current.Session("gbAttachInvtoSingleEmail") = True Then
                                    HttpContext.Current.Session("NoPreviewOther") = False
                                    If pEmailNoPreview Then
                                        If HttpContext.Current.Session("FromBatch") <> "Other" Then
                                            HttpContext.Current.Session("EmailVars") = RecipientAry
                                            g_ReportObject_SWP.Add(MyReportDocument)
                                            Return String.Empty
                                        Else
                                            HttpContext.Current.Session("NoPreviewOther") = True
                                            gf_SendReportMail_NO_UI(collReports, "PDF", RecipientAry, , reportNameCopy, strExtraInfo)
                                            Return String.Empty
                                        End If
                                    End If
                                End If
                            End If
                            gf_SendReportMail_NO_UI(collReports, "PDF", RecipientAry, , reportNameCopy, strExtraInfo)
                            Return String.Empty
                        Else
                            gf_SendReportMail_NO_UI(collReports, "PDF", RecipientAry, , reportNameCopy, "")
                            Return String.Empty
                        End If

                    Else
                        ' When a preview is needed, the attachment format is the mode minus
                        ' "EMAIL", so "EMAILEXCEL" gives "EXCEL". Choosing a specific format
                        ' forces the global email form open, while plain "EMAIL" attaches a PDF.
                        Dim AttachFormat As String

                        AttachFormat = "PDF"
                        If PRorPV.ToUpper <> "EMAIL" Then
                            AttachFormat = PRorPV.ToUpper.Replace("EMAIL", "")
                            OpenGlobalEmailForm = True  'the user explicitly selected the export format.
                        End If
                        gp_SendReportMail(MyReportDocument, AttachFormat, ls_ReceiptAddress, ls_BodyContent, InvNum, "INVOICE", OpenGlobalEmailForm, pFromStatements)
                        Return String.Empty
                    End If
                Case "PDF", "EXCEL", "PDFEXPORT", "RTF", "XML", "DOC", "CSV"
                    ' The document is stored in the session before gf_ConvertToExportFormat runs.
                    ' Both outcomes of the conversion then continue to the shared cleanup below.
                    HttpContext.Current.Session("currentReport") = MyReportDocument

                    gp_CheckEmployeeControl(HttpContext.Current.Session("currentReport"))

                    If gf_ConvertToExportFormat(MyReportDocument, PRorPV) = True Then
                        'pathway for exports content selection
                    Else
                        'When report doesn't load
                    End If
            End Select

            Dim x1 As Short = ls_ReportFile.LastIndexOf("\")
            Dim reportname As String = ls_ReportFile.Substring(x1 + 1)   'report name

            reportname = reportname.Replace(".rpt", "")
            reportname = reportname.Replace(".rpc", "")
            reportname = reportname.Replace(".rpl", "")
            reportname = reportname.Replace("(SQL)", "")

            Dim blnInArray As Boolean = False
            ' The statement template list is sorted in place because BinarySearch needs sorted
            ' input. The bare file name is then searched with a case-insensitive comparer, and an
            ' index above -1 means it was found.
            If blnStatementHomeCurrencyExists Then
                If blnStatementHomeCurrencyExists Then
                    System.Array.Sort(_statementTemplatesArray)
                    Dim index As Integer = Array.BinarySearch(_statementTemplatesArray, MyReportDocument.FileName.Substring(MyReportDocument.FileName.LastIndexOf("\", StringComparison.Ordinal) + 1).ToString, New CaseInsensitiveComparer)
                    If index > -1 Then blnInArray = True
                End If
            End If

            ' A document whose file was found in the statement template list is left open. Every
            ' other document reaching this point is closed, disposed and released.
            If Not MyReportDocument Is Nothing Then
                If Not blnInArray Then
                    MyReportDocument.Close()
                    MyReportDocument.Dispose()
                    MyReportDocument = Nothing
                End If
            End If

            Return ""

        Catch ex As Exception
            ' Any exception from path resolution onward is logged, the document is closed if it
            ' exists, and the exception message becomes the function's result.
            gp_LogExceptionHandler(ex, False)
            If Not MyReportDocument Is Nothing Then
                MyReportDocument.Close()
                MyReportDocument.Dispose()
            End If
            Return ex.Message.ToString
        Finally
        End Try

    End Function

End Module
