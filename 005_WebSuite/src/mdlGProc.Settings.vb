Imports System.Data.OleDb
Imports System.Globalization

' Members of mdlGProc that the modules and pages call and that no file held: the settings table
' (BQSTable, ParamName/ParamValue), the security table, date forms for SQL, the decimal formats
' and the event log.
Partial Public Module mdlGProc

    Public Const YES As Short = 1
    Public Const NO As Short = 0

    ''' <summary>Prefix of per-user settings rows; the yearly settings move (UserPreference) renames BQWS&lt;year&gt;_ rows.</summary>
    Public Const gs_UserSettingsPrefix As String = "BQWS2017"

    Public Const gs_ProdFlavorPermissionMessage As String = "This feature is not available in your edition of the program."

    Public gs_DecimalPlaces As Short = 2
    Public gs_DecimalPlacesForRates As Short = 2
    Public gs_DecimalPlacesForUnits As Short = 2
    Public gs_NumberFormat As String = "0.00"
    Public gbAttachInvtoSingleEmail As Boolean
    Public gi_CustomCount As Integer
    Public gs_LastProjectID As String
    Public gs_EmailstrOption As String
    Public gs_LinkTEAttachments() As String
    Public gs_LinkELAttachments() As String

    ''' <summary>The date separator of the current culture, as in "3/5".</summary>
    Public ReadOnly Property gs_DateSeparator As String
        Get
            Return DateTimeFormatInfo.CurrentInfo.DateSeparator
        End Get
    End Property
    ''' <summary>The culture's number format with the amount decimal places; set by gp_SetDecFormat.</summary>
    Public gs_BQNumberFormatInfo As NumberFormatInfo = CType(CultureInfo.CurrentCulture.NumberFormat.Clone(), NumberFormatInfo)
    Public Const gs_SecurityPermissionMessageRoot As String = "You do not have permission to use this screen."

    ''' <summary>Bit numbers inside a module's security string.</summary>
    Public Class SingleSecuritySetting
        Public Const SVOnly As Short = 27
        Public Const STCOnly As Short = 28
        Public Const SEOnly As Short = 27
        Public Const SELOnly As Short = 28
        Public Enum ReportSlideIndex
            iRead
            iRptAging
            iRptActivity
            iRptExpense
            iRptBilling
            iRptClient
            iRptCompany
            iRptEmployee
            iRptProject
            iRptPayment
            iRptAnalysis
            iRptRecent
        End Enum
    End Class

    ''' <summary>Bit numbers in the time entry and expense log security strings.</summary>
    Public Enum SecurityLevel
        Insert = 1
        DontRequireApproval = 14
    End Enum

    Public Enum SecurityFeatureID
        Access = 0
        Print = 3
        ViewWIPAmount = 5
    End Enum

    ''' <summary>
    ''' Row name of a setting: the key itself, or for a user's own setting "BQWS2017_USER_KEY"
    ''' ("USER_KEY" when pAllVersions, as the e-mail settings are kept across versions).
    ''' </summary>
    Private Function gf_SettingName(ByVal pKey As String, ByVal pPerUser As Boolean, ByVal pUserID As String, ByVal pAllVersions As Boolean) As String
        If Not pPerUser OrElse pUserID & "" = "" Then Return pKey
        Return If(pAllVersions, "", gs_UserSettingsPrefix & "_") & UCase(pUserID) & "_" & pKey
    End Function

    ''' <summary>A command for pSQL on pConn (opened if closed), its ? placeholders taking pValues in order.</summary>
    Friend Function lf_Command(ByVal pConn As OleDbConnection, ByVal pSQL As String, ByVal ParamArray pValues() As Object) As OleDbCommand
        Dim cmd As New OleDbCommand(pSQL, pConn)
        For Each v As Object In pValues
            cmd.Parameters.AddWithValue("@p" & cmd.Parameters.Count, v)
        Next
        If pConn.State = ConnectionState.Closed Then pConn.Open()
        Return cmd
    End Function

    ''' <summary>
    ''' Value of a BQSTable setting, trimmed; pDefault when the row is missing or empty, or the
    ''' table cannot be read.
    ''' </summary>
    Public Function gf_GetSettings(ByVal pConn As OleDbConnection, ByVal pKey As String, Optional ByVal pDefault As String = "",
                                   Optional ByVal pPerUser As Boolean = False, Optional ByVal pUserID As String = "",
                                   Optional ByVal pAllVersions As Boolean = False) As String
        Dim sValue As String = ""
        Try
            Using cmd As OleDbCommand = lf_Command(pConn, "SELECT ParamValue FROM BQSTable WHERE ParamName = ?;", gf_SettingName(pKey, pPerUser, pUserID, pAllVersions))
                sValue = (cmd.ExecuteScalar() & "").Trim
            End Using
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "gf_GetSettings " & pKey)
        End Try
        If sValue = "" Then Return pDefault & ""
        Return sValue
    End Function

    ''' <summary>Writes a BQSTable setting, adding the row when it is not there. False when it cannot be written.</summary>
    Public Function gf_WriteSettings(ByVal pConn As OleDbConnection, ByVal pKey As String, ByVal pValue As String,
                                     Optional ByVal pPerUser As Boolean = False, Optional ByVal pUserID As String = "",
                                     Optional ByVal pAllVersions As Boolean = False) As Boolean
        Dim sName As String = gf_SettingName(pKey, pPerUser, pUserID, pAllVersions)
        Try
            Using cmd As OleDbCommand = lf_Command(pConn, "UPDATE BQSTable SET ParamValue = ? WHERE ParamName = ?;", pValue & "", sName)
                If cmd.ExecuteNonQuery() > 0 Then Return True
            End Using
            Using cmd As OleDbCommand = lf_Command(pConn, "INSERT INTO BQSTable(ParamName,ParamValue) VALUES(?, ?);", sName, pValue & "")
                cmd.ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "gf_WriteSettings " & pKey)
            Return False
        End Try
    End Function

    ''' <summary>The user's security string for one module ("" when none is stored).</summary>
    Public Function gf_GetSecuritySettings(ByVal pModuleID As Integer, ByVal pUserID As String, ByVal pConn As OleDbConnection,
                                           Optional ByVal pRead As Boolean = True, Optional ByVal pArchive As Boolean = False) As String
        Try
            Using cmd As OleDbCommand = lf_Command(pConn, "SELECT Settings FROM SecurityTable WHERE ModuleID = ? AND EmployeeID = ?;", CStr(pModuleID), pUserID & "")
                Return cmd.ExecuteScalar() & ""
            End Using
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "gf_GetSecuritySettings " & pModuleID)
            Return ""
        End Try
    End Function

    ''' <summary>Rows of a query on the session's database.</summary>
    Public Function gf_GetDataRows(ByVal pSQL As String) As DataRowCollection
        Return gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), pSQL, True).Rows
    End Function

    ''' <summary>Single quotes doubled, for a value placed inside a quoted SQL literal.</summary>
    Public Function gf_CleanString(ByVal pValue As String) As String
        Return BQWCFAPIClass.mdlGlobal.gf_CleanString(pValue)
    End Function

    ''' <summary>Month/day/year without padding, e.g. "3/5/2017", or "3/5/2017 14:07:09" with IsLongDate.</summary>
    Public Function MakeUSDATE(ByVal inDate As DateTime, Optional ByVal IsLongDate As Boolean = False) As String
        Return BQWCFAPIClass.mdlGlobal.MakeUSDATE(inDate, IsLongDate)
    End Function

    ''' <summary>Date and time as SQL Server reads it in any language setting, e.g. "2017-03-05T14:07:09".</summary>
    Public Function gf_ConvertDateToISOFormat(ByVal pDate As DateTime) As String
        Return BQWCFAPIClass.mdlGlobal.gf_ConvertDateToISOFormat(pDate)
    End Function

    ''' <summary>Date as the Access database stores it: days since 30 Dec 1899 with the time as fraction, written with a ".".</summary>
    Public Function gf_GetDecimalDate(ByVal pDate As DateTime) As String
        Return BQWCFAPIClass.mdlGlobal.gf_GetDecimalDate(pDate)
    End Function

    ''' <summary>The day, month and year as a short date of the current culture; a day past the month's end gives its last day.</summary>
    Public Function gf_ConvertDateToString(ByVal pDay As String, ByVal pMonth As String, ByVal pYear As String) As String
        Dim iDays As Integer = DateTime.DaysInMonth(CInt(pYear), CInt(pMonth))
        Return New DateTime(CInt(pYear), CInt(pMonth), Math.Min(CInt(pDay), iDays)).ToShortDateString()
    End Function

    ''' <summary>One line in the day's event log in the LogPath folder of the settings file, when a folder is set.</summary>
    Public Sub WriteToEventLogFile(ByVal sUserID As String, ByVal sType As String, ByVal sDescription As String, Optional ByVal sExtra As String = "")
        Try
            Dim sPath As String = HttpContext.Current.Session("LogFilePath") & ""
            If sPath.Trim = "" Then Exit Sub
            IO.File.AppendAllText(IO.Path.Combine(sPath, "WS2017EventLog_" & Now.Day & "_" & Now.Month & "_" & Now.Year & ".txt"),
                                  String.Join(vbTab, Now.ToString(), sUserID, sType, sDescription, sExtra) & Environment.NewLine)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>Separators of the current culture, used by gf_ConvertNumToUSDecimal, and its session values.</summary>
    Public Sub gp_InitializeGlobilization()
        Dim nf As NumberFormatInfo = CultureInfo.CurrentCulture.NumberFormat
        gs_decChar = nf.NumberDecimalSeparator
        gs_DecimalSeperator = nf.NumberDecimalSeparator
        gs_decGroupSep = nf.NumberGroupSeparator
        gs_decCurrSym = nf.CurrencySymbol
        gp_SetCultureSessions()
    End Sub

    ''' <summary>Decimal places of amounts, rates and units from the global settings, and the number format of amounts.</summary>
    Public Sub gp_SetDecFormat(Optional ByVal pConn As OleDbConnection = Nothing)
        If pConn Is Nothing Then pConn = HttpContext.Current.Session("cnGlobal")
        gs_DecimalPlaces = CShort(gf_GetSettings(pConn, "MISC_DECIMAL_PLACES", "2"))
        gs_DecimalPlacesForRates = CShort(gf_GetSettings(pConn, "MISC_DECIMAL_PLACES_RATE", "2"))
        gs_DecimalPlacesForUnits = CShort(gf_GetSettings(pConn, "MISC_DECIMAL_PLACES_UNITS", "2"))
        gs_NumberFormat = "0" & If(gs_DecimalPlaces > 0, "." & New String("0"c, gs_DecimalPlaces), "")
        gs_BQNumberFormatInfo = CType(CultureInfo.CurrentCulture.NumberFormat.Clone(), NumberFormatInfo)
        gs_BQNumberFormatInfo.NumberDecimalDigits = gs_DecimalPlaces
        If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then
            HttpContext.Current.Session("DecimalPlacesForAmounts") = gs_DecimalPlaces
            HttpContext.Current.Session("DecimalPlacesForRates") = gs_DecimalPlacesForRates
            HttpContext.Current.Session("DecimalPlacesForUnits") = gs_DecimalPlacesForUnits
        End If
    End Sub

    ''' <summary>The settings file's values that a new or restored session needs, as gf_DoPostLoginWork reads them.</summary>
    Public Sub gp_LoadApplicationSettings()
        gp_InitializeSettingsFilePath()
        Dim sFile As String = HttpContext.Current.Session("gs_SettingPath")
        With HttpContext.Current.Session
            .Item("BQAppMode") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "BQAPPMODE", sFile)
            .Item("NOOFAJAXRECORDS") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "NOOFAJAXRECORDS", sFile)
            If .Item("NOOFAJAXRECORDS") = "" Then .Item("NOOFAJAXRECORDS") = 29
            .Item("gs_DataProvider") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "DataProvider", sFile)
            .Item("DBName") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "DBName", sFile)
            .Item("gs_InitialCatalog") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "InitialCatalog", sFile)
            .Item("LinkedFilePath") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "FileAttachmentPath", sFile)
            .Item("LogFilePath") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "LogPath", sFile)
            .Item("DisplayExceptions") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "ShowErrors", sFile)
            If .Item("DisplayExceptions") = "" Then .Item("DisplayExceptions") = 0
        End With
    End Sub

    ''' <summary>
    ''' Multiplier and data format ("symbol|group separator|decimal character") of a currency, as
    ''' the payment data class reads them; 1 and "$|,|." when the currency is not found.
    ''' </summary>
    Public Sub gp_subGetCurMF(ByVal pCurrencyID As String, ByRef pMultiplier As Single, ByRef pFormat As String)
        pMultiplier = 1
        pFormat = "$|,|."
        Dim gID As Guid
        If Not Guid.TryParse(pCurrencyID & "", gID) Then Exit Sub
        Try
            Using cmd As OleDbCommand = lf_Command(HttpContext.Current.Session("cnGlobal"), "SELECT CurrentMultiplier, CurrencySymbol, SeparatorChar, DecimalChar FROM CurrencyMultiplier WHERE CurrencyID = ?;", gID)
                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    If dr.Read() Then
                        If Not IsDBNull(dr("CurrentMultiplier")) Then pMultiplier = dr("CurrentMultiplier")
                        pFormat = If(dr("CurrencySymbol") & "" = "", "$", dr("CurrencySymbol")) & "|" &
                                  If(dr("SeparatorChar") & "" = "", ",", dr("SeparatorChar")) & "|" &
                                  If(dr("DecimalChar") & "" = "", ".", dr("DecimalChar"))
                    End If
                End Using
            End Using
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the stored definitions of the SQL Server database's views after table changes:
    ''' first the views over tables only, then (pViewsOnViews) the views built on other views.
    ''' An Access database keeps no view definitions to refresh.
    ''' </summary>
    Public Sub gp_OptimizeViews(ByVal pShowMessage As Boolean, ByVal pViewsOnViews As Boolean)
        lp_ForEachObject("SELECT v.name FROM sys.views v WHERE " & If(pViewsOnViews, "", "NOT ") & "EXISTS (SELECT 1 FROM sys.sql_expression_dependencies d " &
                         "INNER JOIN sys.views r ON r.object_id = d.referenced_id WHERE d.referencing_id = v.object_id);",
                         Function(cn, sName) lf_Command(cn, "EXEC sp_refreshview ?;", sName), pShowMessage, "Views", "gp_OptimizeViews")
    End Sub

    ''' <summary>Rebuilds the indexes and statistics of the time entry table (SQL Server only).</summary>
    Public Sub gp_OptimizeTimeEntries()
        lp_OptimizeTables("name = 'TimeEntry'")
    End Sub

    ''' <summary>Rebuilds the indexes and statistics of the expense log table (SQL Server only).</summary>
    Public Sub gp_OptimizeExpenseEntries()
        lp_OptimizeTables("name = 'ExpenseLog'")
    End Sub

    ''' <summary>Rebuilds the indexes and statistics of every other table of the database.</summary>
    Public Sub gp_OptimizeOtherTables()
        lp_OptimizeTables("name NOT IN ('TimeEntry', 'ExpenseLog')")
    End Sub

    Private Sub lp_OptimizeTables(ByVal pWhere As String)
        lp_ForEachObject("SELECT name FROM sys.tables WHERE " & pWhere & ";",
                         Function(cn, sName)
                             Dim sTable As String = "[" & sName.Replace("]", "]]") & "]"
                             Return lf_Command(cn, "ALTER INDEX ALL ON " & sTable & " REBUILD; UPDATE STATISTICS " & sTable & ";")
                         End Function, True, "Tables", "lp_OptimizeTables")
    End Sub

    ''' <summary>
    ''' Runs pCommand's statement for each object that pListSQL names (SQL Server only), each failure
    ''' logged and the rest still run; with pShowMessage tells whether all of pWhat were optimized.
    ''' </summary>
    Private Sub lp_ForEachObject(ByVal pListSQL As String, ByVal pCommand As Func(Of OleDbConnection, String, OleDbCommand),
                                 ByVal pShowMessage As Boolean, ByVal pWhat As String, ByVal pCaller As String)
        If UCase(HttpContext.Current.Session("gs_DataProvider") & "") <> "SQL" Then Exit Sub
        Dim iFailed As Integer = 0
        Try
            Dim cn As OleDbConnection = HttpContext.Current.Session("cnGlobal")
            For Each dr As DataRow In gf_GetDataTable2(cn, pListSQL, True).Rows
                Try
                    Using cmd As OleDbCommand = pCommand(cn, dr("name") & "")
                        cmd.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    iFailed += 1
                    gp_LogExceptionHandler(ex, False, pCaller & " " & dr("name"))
                End Try
            Next
        Catch ex As Exception
            iFailed += 1
            gp_LogExceptionHandler(ex, False, "")
        End Try
        If pShowMessage Then Alert.Show(If(iFailed = 0, pWhat & " optimized.", "Some " & pWhat.ToLower & " could not be optimized; see the log."), "alert", False, "MID", "Information")
    End Sub

    ''' <summary>Binds a grid to its rows.</summary>
    Public Sub gp_BindGrid(ByVal pGrid As BaseDataList, ByVal pData As Object)
        pGrid.DataSource = pData
        pGrid.DataBind()
    End Sub

    ''' <summary>The date itself on a weekday; a Saturday or Sunday moves on to the Monday.</summary>
    Public Function gp_GetWorkingDay(ByVal pDate As Date) As Date
        If pDate.DayOfWeek = DayOfWeek.Saturday Then Return pDate.AddDays(2)
        If pDate.DayOfWeek = DayOfWeek.Sunday Then Return pDate.AddDays(1)
        Return pDate
    End Function

    ''' <summary>Name of the browser of the current request, e.g. "Firefox".</summary>
    Public Function gf_GetBrowserName() As String
        Return HttpContext.Current.Request.Browser.Browser & ""
    End Function

    ''' <summary>Deletes the files attached to a record and their LinkedFiles rows.</summary>
    Public Sub gp_DeleteAttachedFiles(ByVal pRecordID As String, ByVal pModule As String, ByVal pType As FileAttachmentEntryType)
        Dim sWhere As String = " FROM LinkedFiles WHERE EntryType = ? AND LinkedRecordID = ?;"
        ' The record ID as gf_GetFileLinkedRecordIDFormat writes it, as a value: the GUID of {guid {...}}, else the quoted text.
        Dim sID As String = gf_GetFileLinkedRecordIDFormat(pType, pRecordID)
        Dim oID As Object = If(sID.StartsWith("{guid {"), CObj(New Guid(sID.Substring(7, 36))), sID.Substring(1, sID.Length - 2).Replace("''", "'"))
        Try
            Using cmd As OleDbCommand = lf_Command(HttpContext.Current.Session("cnGlobal"), "SELECT FileURL" & sWhere, CInt(pType), oID)
                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        If IO.File.Exists(dr("FileURL") & "") Then IO.File.Delete(dr("FileURL") & "")
                    End While
                End Using
            End Using
            Using cmd As OleDbCommand = lf_Command(HttpContext.Current.Session("cnGlobal"), "DELETE" & sWhere, CInt(pType), oID)
                cmd.ExecuteNonQuery()
            End Using
            WriteToEventLogFile(HttpContext.Current.Session("gs_UserID") & "", pModule, "Delete", "Attachments of " & pRecordID)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

End Module
