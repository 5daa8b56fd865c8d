Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports Xunit

' 005's joins to 002's library (time entry classes, RTF memos).
Public Class WebSuiteLibraryTests

    <Fact>
    Public Sub RtfMemoBecomesPlainText()
        Assert.Equal("Hello" & vbCr & "World", WebSuite.mdlGProc.CRTF2Text("{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0 Hello\par World}"))
        Assert.Equal("plain", WebSuite.mdlGProc.gf_RemoveRTFFormatting("plain"))
    End Sub

    <Fact>
    Public Sub TimeEntryGivenTheSessionsConnectionRunsOnItsSqlClientTwin()
        Dim context = NewContext("http://127.0.0.1/t.aspx")
        context.Session("cnGlobal") = New Object ' Mono builds no OleDbConnection; any other object stands for it
        context.Session("cnGlobalSQLNative") = New SqlConnection("Data Source=127.0.0.1,1;Initial Catalog=x;User ID=u;Password=p;Connect Timeout=1")
        Try
            Assert.Throws(Of SqlException)(Function() New WebSuite.BQWS_TimeEntry.TimeEntry(context.Session("cnGlobal"), WebSuite.BQENUMS.BQWS_DataBaseType.SQL))
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

End Class
