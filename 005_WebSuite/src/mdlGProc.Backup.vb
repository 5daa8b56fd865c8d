' Backs up the session's SQL Server database to a timestamped .bak file and returns a status
' message rather than throwing. The target folder comes from the MISC_BACKUPDIR_LOC global setting
' when it is set, and otherwise from the server's registered default backup directory. Either
' choice replaces the path read from the settings file. The code depends on the session holding
' cnGlobal, gs_SettingPath and gs_InitialCatalog.
Imports System.Data
Imports System.Data.OleDb
Imports BQNetX64
Imports System.IO
Imports System.Web.HttpContext
Imports System.Web

Partial Public Module mdlGProc

#Region "Functions"
    Public Function gp_SQLFileBackup()
        Dim lsRowData As String = String.Empty
        Try
            Dim lsLogPath As String
            Dim lsDefaultDB As String
            lsDefaultDB = ""
            lsLogPath = ""
            Dim sqlStr As String
            Dim vRet As Object
            lsLogPath = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "LogPath", Current.Session("gs_SettingPath"))

            ' Appending an empty string turns a missing setting into "", so the check below falls
            ' through to the server default.
            vRet = gf_GetSettings(Current.Session("cnGlobal"), "MISC_BACKUPDIR_LOC", "", False, "", False) & ""

            If vRet <> "" Then
                lsLogPath = vRet

            Else
                sqlStr = ""
                ' Asks SQL Server for its own default backup folder from the instance registry, so
                ' the path is on the database server's machine.
                sqlStr = "DECLARE @BackupDirectory NVARCHAR(100)"

                'Get the default SQL Server Backup directory
                sqlStr = sqlStr & "EXEC master..xp_instance_regread @rootkey = 'HKEY_LOCAL_MACHINE',  "
                sqlStr = sqlStr & "  @key = 'Software\Microsoft\MSSQLServer\MSSQLServer',  "
                sqlStr = sqlStr & " @value_name = 'BackupDirectory', @BackupDirectory = @BackupDirectory OUTPUT ;  "

                sqlStr = sqlStr & "SELECT @BackupDirectory AS [SQL Server default backup Value]"

                lsLogPath = gf_ExecuteQueryScalar(sqlStr, Current.Session("cnGlobal"))

            End If

            If Not String.IsNullOrEmpty(lsLogPath) Then


                Dim sqlFile As String
                Dim dateString As String = Format(Now(), "MMddyyhhmmss")
                sqlFile = lsLogPath & "\" & Current.Session("gs_InitialCatalog") & "_" & dateString & ".bak"
                ' If the file already exists or the catalog name is empty, the caller gets the
                ' generic failure message and nothing is overwritten.
                If Not File.Exists(sqlFile) AndAlso Not String.IsNullOrEmpty(Current.Session("gs_InitialCatalog")) Then
                    Dim sqlCon As OleDbCommand = New OleDbCommand()
                    ' Doubling ] and ' keeps the catalog name and path intact inside the bracketed
                    ' identifier and the quoted literal.
                    Dim SQLString As String = String.Format("BACKUP DATABASE [{0}] TO DISK = '{1}' ", Replace(CStr(Current.Session("gs_InitialCatalog")), "]", "]]"), Replace(sqlFile, "'", "''"))
                    With sqlCon
                        .Connection = Current.Session("cnGlobal")
                        .CommandType = CommandType.Text
                        ' Sets 300 seconds, well above the 30-second default, since a full backup
                        ' can run long.
                        .CommandTimeout = 300
                        .CommandText = SQLString
                    End With
                    If sqlCon.Connection.State = ConnectionState.Closed Then sqlCon.Connection.Open()
                    Try
                        sqlCon.ExecuteNonQuery()
                    Finally
                        ' Closes the shared session connection even if it was already open before
                        ' this call.
                        sqlCon.Connection.Close()
                    End Try
                    lsRowData = "Backup is completed successfully and copied to backup folder." & vbCrLf &
                                " Folder Location: " & lsLogPath & "\" & vbCrLf & "File Name: " & Current.Session("gs_InitialCatalog") & "_" & dateString & ".bak"
                Else
                    lsRowData = "Unable to create backup. Please try again."
                End If
            Else
                lsRowData = "Unable to create backup. Please specify database backup location in Global Settings."
            End If

        Catch ex As Exception

            ' Any failure, including one from the backup itself, goes back to the caller as text.
            lsRowData = ex.Message.ToString
        End Try
        Return lsRowData
    End Function


#End Region

End Module
