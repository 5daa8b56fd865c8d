' Gives the class IDisposable support and two helpers used across it: number formatting for SQL
' text and file logging. Dispose only writes a log entry through gp_LogExceptionHandler and marks
' the instance disposed. gp_LogExceptionHandler resolves _gs_LogFilePath, falling back to the temp
' folder. It appends entries to a daily text file, which is set aside once it passes 2,000,000
' bytes.
Namespace BQAccounting2017.BQAccounting
    Partial Public Class BQAccounting : Implements IDisposable


        ''' <summary>
        ''' Does the work in Dispose(True), then keeps the finalizer from running for this object.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
        ''' <summary>
        ''' Logs an info entry on every call, even a repeated one, before the disposed check;
        ''' disposing is not read and nothing else is released.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            gp_LogExceptionHandler(Nothing, False, "BQACCOUTING2016 DLL DISPOSE CALLED...")

            If Me.disposed Then Return
            Me.disposed = True
        End Sub
        '<summary>
        'This function used for replace the "seperator" by "."
        'tihs wu will use while saving data into database.
        '</summary>

        Public Function gf_CleanNumber(ByVal sInput As Double) As String
            ' A String argument is first parsed into the Double under the current culture, then
            ' reformatted with '.' as separator; under a ',' culture, "12,5" parses to 12.5,
            ' prints as "12,5" and returns "12.5".
            Try
                If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator.Trim = "." Then
                    ' Implicit Double-to-String conversion under a culture that already uses '.'.
                    Return sInput
                Else
                    Return sInput.ToString.Replace(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator.Trim, ".")
                End If

            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            End Try
            ' Reached only after an exception; returns the number in current-culture form.
            Return sInput
        End Function


        Public Sub gp_LogExceptionHandler(ByVal ex As Exception, Optional pIgnoreExceptionLog As Boolean = False, Optional pLogInfo As String = "")
            ' A True flag suppresses all logging for this call.
            If pIgnoreExceptionLog Then
                Exit Sub
            End If

            ' In VB, Nothing also equals "", so an unset path falls back to the temp folder.
            If _gs_LogFilePath = "" Then
                _gs_LogFilePath = IO.Path.GetTempPath()
            End If

            ' Drops one trailing backslash because the file names below add their own.
            If _gs_LogFilePath.Last = "\" Then
                _gs_LogFilePath = _gs_LogFilePath.Substring(0, _gs_LogFilePath.Length - 1)
            End If

            If IO.Directory.Exists(_gs_LogFilePath) = False Then
                Try
                    IO.Directory.CreateDirectory(_gs_LogFilePath)
                Catch exx As Exception
                    ' If the folder cannot be created, logs go to the temp folder, whose trailing
                    ' separator is cut off here.
                    _gs_LogFilePath = IO.Path.GetTempPath()
                    _gs_LogFilePath = _gs_LogFilePath.Substring(0, _gs_LogFilePath.Length - 1)
                End Try
            End If

            ' One file per day, named from day, month and year without zero padding, e.g. day 5 of
            ' month 3 gives _5_3_ before the year.
            Dim logFile As String = _gs_LogFilePath & "\BQAccounting2017Log_" & Now.Date.Day & "_" & Now.Date.Month & "_" & Now.Date.Year & ".txt"
            If (System.IO.File.Exists(logFile) = True) Then
                Dim fi As New System.IO.FileInfo(logFile)
                ' Past the limit the file is renamed with a GUID suffix, so this append starts a
                ' fresh file; the check runs before writing, so a file can end slightly larger.
                If (fi.Length > 2000000) Then
                    fi.MoveTo(_gs_LogFilePath & "\BQAccounting2017Log_" & Now.Date.Day & "_" & Now.Date.Month & "_" & Now.Date.Year & "_" & Guid.NewGuid.ToString & ".txt")
                End If
            End If

            Dim sb As New System.Text.StringBuilder()
            If ex IsNot Nothing Then
                sb.AppendLine()
                sb.AppendLine("****** EXCEPTION BEGIN ********")
                ' Walks the InnerException chain, outermost first, writing each message and stack
                ' trace.
                While (ex IsNot Nothing)
                    sb.AppendLine(ex.Message)
                    sb.AppendLine(ex.StackTrace)
                    ex = ex.InnerException
                End While
                sb.AppendLine()
                ' Also records the logger's own call stack, with file and line details where
                ' available.
                Dim st As New System.Diagnostics.StackTrace(True)
                sb.AppendLine("****** STACK TRACE BEGIN ********")
                sb.AppendLine()
                sb.AppendLine(st.ToString())
                sb.AppendLine()
                sb.AppendLine("****** STACK TRACE ENDS ********")
                sb.AppendLine()
                sb.AppendLine(pLogInfo.ToString)
                sb.AppendLine("****** EXCEPTION END ********")
            Else
                ' With no exception and no info text the body is empty, yet a timestamped blank
                ' entry is still written.
                If pLogInfo.ToString <> "" Then
                    sb.AppendLine("******* LOG INFO ONLY BEGIN *************")
                    sb.AppendLine(pLogInfo.ToString)
                    sb.AppendLine("******* LOG INFO ONLY END *************")
                End If
            End If
            ' AppendAllText creates the file if needed; each entry is three newlines, the local
            ' time, then the body.
            System.IO.File.AppendAllText(logFile,
                                         String.Format("{0}{1}{2}{3}{4}{5}{6}",
                                         Environment.NewLine,
                                         Environment.NewLine,
                                                               Environment.NewLine,
                                                               Date.Now.ToString(),
                                                               Environment.NewLine,
                                                               sb.ToString(),
                                                               Environment.NewLine
                                                               )
                                         )

        End Sub

    End Class
End Namespace
