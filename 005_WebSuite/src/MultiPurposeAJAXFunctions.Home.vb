Imports System.Data.OleDb
Imports System.Web.Script.Serialization

''' <summary>The home page's message and memorized report boxes (operations GETMESSAGEDATA and GETMEMORIZEDREPORTS).</summary>
Partial Public Class MultiPurposeAJAXFunctions

    ''' <summary>
    ''' The user's unread messages, newest first, as a list like the reminder tree, or the plain
    ''' message when there are none or they cannot be read.
    ''' </summary>
    Protected Sub fp_getMessage()
        Dim lsOut As String = ""
        Try
            Using cmd As OleDbCommand = lf_Command(Session("cnGlobal"), "SELECT MessageDate, MessageFrom, Message FROM MessageTable WHERE MessageTo = ? AND MessageReaded = 0 AND (DeleteStatus <> 2 OR DeleteStatus IS NULL) ORDER BY MessageDate DESC;", Session("gs_UserID") & "")
                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        lsOut &= "<li><span class='file'>" & dr("MessageDate") & " " & HttpUtility.HtmlEncode(dr("MessageFrom") & "") & " : " & HttpUtility.HtmlEncode(dr("Message") & "") & "</span></li>"
                    End While
                End Using
            End Using
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Response.Write(If(lsOut = "", "<br><br><center><b>You do not have any messages</b></center>", "<ul id='browser' class='treeview-gray'>" & lsOut & "</ul>"))
    End Sub

    ''' <summary>
    ''' The user's own reports (MyReports) by name, file and group, as JSON rows; the page launches
    ''' one through LAUNCHMEMORIZEDREPORT. An empty list when they cannot be read.
    ''' </summary>
    Protected Sub fp_getMemorizedReports()
        Dim ldt As New DataTable
        Try
            Using da As New OleDbDataAdapter(lf_Command(Session("cnGlobal"), "SELECT ReportList.ReportName, ReportList.ReportFileName, ReportList.ReportGroup FROM ReportList INNER JOIN MyReports ON ReportList.ReportID = MyReports.ReportID WHERE MyReports.EmployeeID = ? ORDER BY ReportList.ReportName;", Session("gs_UserID") & ""))
                da.Fill(ldt)
            End Using
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Response.ContentType = "application/json"
        Response.Write(New JavaScriptSerializer().Serialize(JSONHelper.DataTableToJson(ldt)))
    End Sub

End Class
