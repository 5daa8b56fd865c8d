Imports System.Data.SqlClient
Imports System.IO
Imports Xunit

' The new company database of the service's class library (mdlGlobal.NewDatabase.vb).
Public Class ApiClassNewDatabaseTests

    <Fact>
    Public Sub ViewsScriptRunsBatchByBatch()
        ' Each run uses two fresh view names, so the log checks below cannot match text that
        ' earlier runs wrote into the same day's log.
        Dim sA As String = "v" & Guid.NewGuid().ToString("N"), sB As String = "v" & Guid.NewGuid().ToString("N")
        Dim sScript As String = Path.GetTempFileName()
        ' The script splits its batches with a lowercase "go" line and an uppercase "GO" line
        ' padded with spaces, so both forms of the separator are exercised.
        File.WriteAllText(sScript, "CREATE VIEW " & sA & " AS SELECT 1" & vbCrLf & "go" & vbCrLf & "CREATE VIEW " & sB & " AS SELECT 2" & vbCrLf & " GO " & vbCrLf)
        BQWCFAPIClass.mdlGlobal.gs_BQViews = sScript
        BQWCFAPIClass.mdlGlobal.gp_OptimizeViews(New SqlConnection("Data Source=127.0.0.1,1;Connect Timeout=1"))
        File.Delete(sScript)
        ' The log name joins day, month and year without zero padding, the same name SqlSent
        ' builds.
        Dim sLog As String = File.ReadAllText(Path.Combine(Path.GetTempPath(), "BQWCFAPIClassLog_" & Now.Day & "_" & Now.Month & "_" & Now.Year & ".txt"))
        Assert.Contains("CREATE VIEW " & sA & " AS SELECT 1", sLog)
        Assert.Contains("CREATE VIEW " & sB & " AS SELECT 2", sLog)
        ' This fails if the first batch reached the log with its separator line still attached.
        Assert.DoesNotContain(sA & " AS SELECT 1" & vbCrLf & "go", sLog)
    End Sub

End Class
