Imports System.Data.OleDb
Imports System.Data.SqlClient

''' <summary>
''' Upgrade of a company database to a new version (UpgradeBQOFile): the data of the original
''' database is copied into a new database of the new version on the same server, its triggers and
''' procedures follow, and the new database takes the original's name. The progress is kept in the
''' original's BQSTable (ConversionStatus, ConversionTable, ConversionValue), where
''' GetConversionStatus reads it.
''' </summary>
Public Class clsConvertDB
    ''' <summary>Name of the original database and of the new one being filled.</summary>
    Public Shared OriginalDBGuid As String = ""
    Public Shared NewDBName As String = ""

    Private Const cClearStatusSQL As String = "DELETE FROM BQSTable WHERE ParamName IN ('ConversionStatus', 'ConversionTable', 'ConversionValue');"

    ''' <summary>Clears the progress of an earlier conversion.</summary>
    Public Shared Sub ResetConversionKeyValueinBQSTable(ByVal cnGlobal As SqlConnection)
        mdlGlobal.gf_ExecuteQuery(cClearStatusSQL, cnGlobal)
    End Sub

    ''' <summary>
    ''' Copies every table of the new database (pNewCS) that the original (pOriginalCS) also holds,
    ''' the columns both hold, replacing the new database's rows; each table is written to the log
    ''' file pLogPath and the progress (percent of tables done) to the original's BQSTable.
    ''' False when a step fails (status "Failed").
    ''' </summary>
    Public Shared Function ConvertDB(ByVal pOriginalCS As String, ByVal pNewCS As String, ByVal pLogPath As String) As Boolean
        Dim cnOriginal As New OleDbConnection(pOriginalCS), cnNew As New OleDbConnection(pNewCS)
        Dim sTable As String = ""
        Try
            cnOriginal.Open()
            cnNew.Open()
            Dim dtColumns As New DataTable
            Using da As New OleDbDataAdapter("SELECT c.TABLE_NAME, c.COLUMN_NAME, OBJECTPROPERTY(OBJECT_ID(QUOTENAME(c.TABLE_NAME)), 'TableHasIdentity') AS HasIdentity " &
                    "FROM INFORMATION_SCHEMA.COLUMNS c INNER JOIN INFORMATION_SCHEMA.TABLES t ON t.TABLE_NAME = c.TABLE_NAME AND t.TABLE_TYPE = 'BASE TABLE' " &
                    "INNER JOIN " & lf_Name(cnOriginal.Database) & ".INFORMATION_SCHEMA.COLUMNS o ON o.TABLE_NAME = c.TABLE_NAME AND o.COLUMN_NAME = c.COLUMN_NAME " &
                    "WHERE COLUMNPROPERTY(OBJECT_ID(QUOTENAME(c.TABLE_NAME)), c.COLUMN_NAME, 'IsComputed') = 0 AND c.DATA_TYPE <> 'timestamp' " &
                    "ORDER BY c.TABLE_NAME, c.ORDINAL_POSITION;", cnNew)
                da.Fill(dtColumns)
            End Using
            Dim lstTables As List(Of String) = dtColumns.AsEnumerable().Select(Function(r) CStr(r("TABLE_NAME"))).Distinct().ToList()
            For i As Integer = 0 To lstTables.Count - 1
                sTable = lstTables(i)
                lp_Status(cnOriginal, "Converting", sTable, i * 100 \ lstTables.Count)
                Dim drCols() As DataRow = dtColumns.Select("TABLE_NAME = '" & sTable.Replace("'", "''") & "'")
                Dim sCols As String = String.Join(", ", drCols.Select(Function(r) lf_Name(CStr(r("COLUMN_NAME")))))
                Dim sIdentity As String = If(CInt(drCols(0)("HasIdentity")) = 1, "SET IDENTITY_INSERT " & lf_Name(sTable) & " {0}; ", "")
                Using cmd As New OleDbCommand(String.Format(sIdentity, "ON") & "DELETE FROM " & lf_Name(sTable) & "; INSERT INTO " & lf_Name(sTable) & " (" & sCols & ") SELECT " & sCols &
                                              " FROM " & lf_Name(cnOriginal.Database) & ".dbo." & lf_Name(sTable) & "; " & String.Format(sIdentity, "OFF"), cnNew)
                    cmd.CommandTimeout = 0
                    lp_Log(pLogPath, sTable & ": " & cmd.ExecuteNonQuery() & " rows")
                End Using
            Next
            lp_Status(cnOriginal, "Completed", "", 100)
            Return True
        Catch ex As Exception
            mdlGlobal.gp_LogExceptionHandler(ex, False, "ConvertDB " & sTable)
            lp_Log(pLogPath, sTable & ": " & ex.Message)
            Try
                lp_Status(cnOriginal, "Failed", sTable, 0)
            Catch
            End Try
            Return False
        Finally
            cnOriginal.Close()
            cnNew.Close()
        End Try
    End Function

    ''' <summary>Creates the original database's triggers and procedures in the new one; one that fails is logged and the next follows.</summary>
    Public Shared Sub fp_CopyTriggerAndProcedure(ByVal cnOriginal As SqlConnection, ByVal cnNew As SqlConnection)
        Dim dt As DataTable = mdlGlobal.gf_GetDataTable("SELECT m.definition FROM sys.sql_modules m INNER JOIN sys.objects o ON o.object_id = m.object_id " &
                                                        "WHERE o.type IN ('TR', 'P') AND o.is_ms_shipped = 0 ORDER BY o.type DESC;", cnOriginal)
        If dt Is Nothing Then Exit Sub
        For Each dr As DataRow In dt.Rows
            mdlGlobal.gf_ExecuteQuery(dr("definition") & "", cnNew)
        Next
    End Sub

    ''' <summary>Sets the version number of the new database to that of the version year (2017 is 18.00).</summary>
    Public Shared Sub Update_Miscellaneous(ByVal cnNew As SqlConnection, ByVal pVersionYear As String)
        Using cmd As New SqlCommand("UPDATE Miscellaneous SET VersionNum = @VersionNum;", cnNew)
            cmd.Parameters.AddWithValue("@VersionNum", clsGlobalProc.getWSVersionNum(pVersionYear))
            lf_Run(cmd)
        End Using
    End Sub

    ''' <summary>Encrypts the employees' social security numbers (EmpSSN) of the converted database, which older versions kept as plain text.</summary>
    Public Shared Sub fp_EncryptEmployeeSSN(ByVal cnNew As SqlConnection)
        Dim dt As DataTable = mdlGlobal.gf_GetDataTable("SELECT EmployeeID, EmpSSN FROM Employee WHERE EmpSSN <> '';", cnNew)
        If dt Is Nothing Then Exit Sub
        For Each dr As DataRow In dt.Rows
            Using cmd As New SqlCommand("UPDATE Employee SET EmpSSN = @EmpSSN WHERE EmployeeID = @EmployeeID;", cnNew)
                cmd.Parameters.AddWithValue("@EmpSSN", mdlEncryption.DoEncryptSafeMode(dr("EmpSSN") & ""))
                cmd.Parameters.AddWithValue("@EmployeeID", dr("EmployeeID"))
                lf_Run(cmd)
            End Using
        Next
    End Sub

    ''' <summary>Renames database pOldName to pNewName on the server of cnServer; False when it fails.</summary>
    Public Shared Function RenameDataFile(ByVal pOldName As String, ByVal pNewName As String, ByVal cnServer As SqlConnection) As Boolean
        Using cmd As New SqlCommand("ALTER DATABASE " & lf_Name(pOldName) & " SET SINGLE_USER WITH ROLLBACK IMMEDIATE; ALTER DATABASE " & lf_Name(pOldName) &
                                    " MODIFY NAME = " & lf_Name(pNewName) & "; ALTER DATABASE " & lf_Name(pNewName) & " SET MULTI_USER;", cnServer)
            Return lf_Run(cmd)
        End Using
    End Function

    Private Shared Function lf_Name(ByVal pName As String) As String
        Return "[" & (pName & "").Replace("]", "]]") & "]"
    End Function

    Private Shared Sub lp_Status(ByVal cnOriginal As OleDbConnection, ByVal pStatus As String, ByVal pTable As String, ByVal pPercent As Integer)
        Using cmd As New OleDbCommand(cClearStatusSQL & " INSERT INTO BQSTable (ParamName, ParamValue) VALUES ('ConversionStatus', ?), ('ConversionTable', ?), ('ConversionValue', ?);", cnOriginal)
            cmd.Parameters.AddWithValue("Status", pStatus)
            cmd.Parameters.AddWithValue("Table", pTable)
            cmd.Parameters.AddWithValue("Value", CStr(pPercent))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs cmd on its connection, opened for it when closed; False when it fails (logged).</summary>
    Private Shared Function lf_Run(ByVal cmd As SqlCommand) As Boolean
        Dim bOpened As Boolean = cmd.Connection.State = ConnectionState.Closed
        Try
            If bOpened Then cmd.Connection.Open()
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            mdlGlobal.gp_LogExceptionHandler(ex, False, cmd.CommandText)
            Return False
        Finally
            If bOpened Then cmd.Connection.Close()
        End Try
    End Function

    Private Shared Sub lp_Log(ByVal pLogPath As String, ByVal pLine As String)
        Try
            IO.File.AppendAllText(pLogPath, Now.ToString() & vbTab & pLine & Environment.NewLine)
        Catch
        End Try
    End Sub
End Class

