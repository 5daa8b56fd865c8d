Imports System.Data.SqlClient
Imports System.Globalization

' The library's shared members: globals, enums, data access on the caller's SqlConnection, date and
' number forms for SQL, settings and the error log. The classes of this library call them
' unqualified; clsGlobalProc hands them on to the service.
Partial Public Module mdlGlobal

    ''' <summary>"SQL" for SQL Server, the only data host the service connects to.</summary>
    Public gs_DataProvider As String = "SQL"
    ''' <summary>Decimal places of amounts (MISC_DECIMAL_PLACES); set by gp_SetDecFormat.</summary>
    Public DecimalPlaces As Integer = 2
    ''' <summary>The general activities that overtime and comp time leave out.</summary>
    Public gs_DefaultGENVAC As String = "GEN:VAC"
    Public gs_DefaultGENSICK As String = "GEN:SICK"
    Public gs_DefaultGENHOL As String = "GEN:HOL"
    Public gs_DefaultGENCOMP As String = "GEN:COMP"
    ''' <summary>Paths of the template database and of the views script that a new database is filled from.</summary>
    Public gs_TemplateDB As String = ""
    Public gs_BQViews As String = ""

    ''' <summary>Entry types of WorkFlow and LinkedFiles records.</summary>
    Public Enum enTables
        ExpenseLog = 7
        TimeEntries = 8
    End Enum

    Public Enum ModuleName
        ExpenseLog = enTables.ExpenseLog
    End Enum

    ''' <summary>ApprovalStatus of a time or expense entry.</summary>
    Public Enum ApprovalType
        NotSubmitted = 0
        Approved = 2
    End Enum

    ''' <summary>WorkFlowAction written for an entry saved as approved, the same action time entries write.</summary>
    Public Enum EntryType
        Add = 2
    End Enum

    ''' <summary>Rows affected by pString on pCN (opened if closed), or -1 when it fails.</summary>
    Public Function gf_ExecuteQuery(ByVal pString As String, ByVal pCN As SqlConnection, Optional ByVal pCloseConnection As Boolean = True,
                                    Optional ByVal pIgnoreExceptionLog As Boolean = False) As Integer
        Dim bOpened As Boolean = False
        Try
            bOpened = lf_Open(pCN)
            Using cmd As New SqlCommand(pString, pCN)
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            gp_LogExceptionHandler(ex, pIgnoreExceptionLog, pString)
            Return -1
        Finally
            If bOpened AndAlso pCloseConnection Then pCN.Close()
        End Try
    End Function

    ''' <summary>First column of the first row as text ("" for NULL); Nothing for no row, "" for an error.</summary>
    Public Function gf_ExecuteQueryScalar(ByVal pString As String, ByVal pCN As SqlConnection, Optional ByVal pCloseConnection As Boolean = True) As String
        Dim bOpened As Boolean = False
        Try
            bOpened = lf_Open(pCN)
            Using cmd As New SqlCommand(pString, pCN)
                Dim oResult As Object = cmd.ExecuteScalar()
                Return If(oResult Is Nothing, Nothing, oResult & "")
            End Using
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, pString)
            Return ""
        Finally
            If bOpened AndAlso pCloseConnection Then pCN.Close()
        End Try
    End Function

    ''' <summary>Opens a closed connection; True when this call opened it.</summary>
    Private Function lf_Open(ByVal pCN As SqlConnection) As Boolean
        If pCN.State <> ConnectionState.Closed Then Return False
        pCN.Open()
        Return True
    End Function

    ''' <summary>A command for pSQL on pCN, its @p0, @p1 ... taking pValues in order.</summary>
    Private Function lf_Command(ByVal pCN As SqlConnection, ByVal pSQL As String, ByVal ParamArray pValues() As Object) As SqlCommand
        Dim cmd As New SqlCommand(pSQL, pCN)
        For Each v As Object In pValues
            cmd.Parameters.AddWithValue("@p" & cmd.Parameters.Count, v)
        Next
        Return cmd
    End Function

    ''' <summary>The rows of pSQL, or Nothing when it fails.</summary>
    Public Function gf_GetDataTable(ByVal pSQL As String, ByVal pCN As SqlConnection) As DataTable
        Return gf_GetDataTable(pCN, pSQL, 0, 0, 0, True)
    End Function

    ''' <summary>
    ''' One page of pSQL's rows (page pCurrentPage of pPageSize rows), or with GetAllRows all of them,
    ''' at most maxRecords when that is above 0; Nothing when it fails.
    ''' </summary>
    Public Function gf_GetDataTable(ByVal pCN As SqlConnection, ByVal pSQL As String, ByVal pCurrentPage As Short, ByVal pPageSize As Short,
                                    ByVal maxRecords As Integer, Optional ByVal GetAllRows As Boolean = False) As DataTable
        If pSQL.Trim = "" Then Return Nothing
        Dim ds As New DataSet With {.EnforceConstraints = False}
        Try
            Using da As New SqlDataAdapter(pSQL, pCN)
                If Not GetAllRows Then
                    da.Fill(ds, pCurrentPage * pPageSize, pPageSize, "WS")
                ElseIf maxRecords > 0 Then
                    da.Fill(ds, 0, maxRecords, "WS")
                Else
                    da.Fill(ds, "WS")
                End If
            End Using
            Return ds.Tables("WS")
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, pSQL)
            Return Nothing
        End Try
    End Function

    ''' <summary>Value of a BQSTable setting, trimmed; pDefault when the row is missing or empty, or the table cannot be read.</summary>
    Public Function gf_GetSettings(ByVal pKey As String, ByVal pDefault As String, ByVal pCN As SqlConnection) As String
        Dim sValue As String = ""
        Try
            Using cmd As New SqlCommand("SELECT ParamValue FROM BQSTable WHERE ParamName = @ParamName;", pCN)
                cmd.Parameters.AddWithValue("@ParamName", pKey)
                Dim bOpened As Boolean = lf_Open(pCN)
                sValue = (cmd.ExecuteScalar() & "").Trim
                If bOpened Then pCN.Close()
            End Using
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "gf_GetSettings " & pKey)
        End Try
        If sValue = "" Then Return pDefault & ""
        Return sValue
    End Function

    ''' <summary>Decimal places of amounts from the global settings.</summary>
    Public Sub gp_SetDecFormat(ByVal pCN As SqlConnection)
        DecimalPlaces = CInt(gf_GetSettings("MISC_DECIMAL_PLACES", "2", pCN))
    End Sub

    ''' <summary>Single quotes doubled, for a value placed inside a quoted SQL literal.</summary>
    Public Function gf_CleanString(ByVal pValue As String) As String
        Return (pValue & "").Replace("'", "''")
    End Function

    ''' <summary>The text before the first null character, trimmed: the value an API wrote into a buffer.</summary>
    Public Function MyTrim(ByVal pValue As String) As String
        Dim i As Integer = (pValue & "").IndexOf(vbNullChar)
        If i >= 0 Then pValue = pValue.Substring(0, i)
        Return (pValue & "").Trim
    End Function

    ''' <summary>Month/day/year without padding, e.g. "3/5/2017", or "3/5/2017 14:07:09" with IsLongDate.</summary>
    Public Function MakeUSDATE(ByVal inDate As DateTime, Optional ByVal IsLongDate As Boolean = False) As String
        Dim sDate As String = inDate.Month & "/" & inDate.Day & "/" & inDate.Year
        If IsLongDate Then sDate &= " " & inDate.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
        Return sDate
    End Function

    ''' <summary>Date and time as SQL Server reads it in any language setting, e.g. "2017-03-05T14:07:09".</summary>
    Public Function gf_ConvertDateToISOFormat(ByVal pDate As DateTime) As String
        Return pDate.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Date as the Access database stores it: days since 30 Dec 1899 with the time as fraction, written with a ".".</summary>
    Public Function gf_GetDecimalDate(ByVal pDate As DateTime) As String
        Return pDate.ToOADate().ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A number written with "." as it comes from the client, in the current culture's form ("12.5" is "12,5" where the comma is the decimal sign).</summary>
    Public Function ConvertUSNumToGlobalDecimal(ByVal pUSNumberValue As String) As String
        Return (pUSNumberValue & "").Replace(".", CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
    End Function

    ''' <summary>
    ''' A value for an SQL Server VALUES list: NULL when empty, a quoted braced GUID, a number with
    ''' "." (the client's "." form), a "date2" (local time) as UTC, or quoted text.
    ''' </summary>
    Public Function gf_AppendSQLInsertString(ByVal pValue As String, Optional ByVal pDataType As String = "String") As String
        If pValue & "" = "" Then Return "NULL"
        Select Case pDataType.ToLower
            Case "guid"
                Return "'{" & gf_CleanString(pValue) & "}'"
            Case "number"
                Return CDec(ConvertUSNumToGlobalDecimal(pValue)).ToString(CultureInfo.InvariantCulture)
            Case "date2"
                Return "'" & gf_CleanString(TimeZone.CurrentTimeZone.ToUniversalTime(CDate(pValue))) & "'"
            Case Else
                Return "'" & gf_CleanString(pValue) & "'"
        End Select
    End Function

    ''' <summary>
    ''' "Field = value" for an UPDATE SET list, the value as gf_AppendSQLInsertString writes it; a
    ''' LastUpdated "date" is always the current UTC time, month/day/year.
    ''' </summary>
    Public Function gf_AppendSQLUpdateString(ByVal pFieldName As String, ByVal pValue As String, Optional ByVal pDataType As String = "String") As String
        If pDataType.ToLower = "date" AndAlso pFieldName.ToLower = "lastupdated" Then pValue = MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True)
        Return pFieldName & " = " & gf_AppendSQLInsertString(pValue, pDataType)
    End Function

    ''' <summary>One writer at a time: two requests appending at once would lose a line to the file lock.</summary>
    Private ReadOnly lo_LogLock As New Object

    ''' <summary>
    ''' Appends the error (or, with no exception, pLogInfo alone) to the day's log file of this
    ''' library in the temp folder, unless pIgnoreExceptionLog.
    ''' </summary>
    Public Sub gp_LogExceptionHandler(ByVal ex As Exception, Optional ByVal pIgnoreExceptionLog As Boolean = False, Optional ByVal pLogInfo As String = "")
        If pIgnoreExceptionLog Then Exit Sub
        Try
            Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "BQWCFAPIClassLog_" & Now.Day & "_" & Now.Month & "_" & Now.Year & ".txt")
            SyncLock lo_LogLock
                IO.File.AppendAllText(sFile, Now.ToString() & vbTab & If(ex Is Nothing, "", ex.ToString()) & vbTab & pLogInfo & Environment.NewLine)
            End SyncLock
        Catch
        End Try
    End Sub

End Module
