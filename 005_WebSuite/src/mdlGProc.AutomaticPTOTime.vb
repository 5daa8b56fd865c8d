Imports System.Data.OleDb

Partial Public Module mdlGProc

    ''' <summary>
    ''' Records an approved PTO request (PTORequests row pPTOID) as time of its employee on its
    ''' start date through gf_SaveAutoTimeRecordPTO, which maps the new entries to the request:
    ''' comp time when the request carries comp time hours, else vacation.
    ''' </summary>
    Public Sub gp_MakeAutomaticTEFromPTO(ByVal pPTOID As String)
        Try
            Dim dt As New DataTable
            Using da As New OleDbDataAdapter("SELECT EmployeeID, StartDate, TotalHours, CompTimeHours FROM PTORequests WHERE PTOID = ?", CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                da.SelectCommand.Parameters.AddWithValue("PTOID", New Guid(pPTOID))
                da.Fill(dt)
            End Using
            If dt.Rows.Count = 0 Then Exit Sub
            With dt.Rows(0)
                gf_SaveAutoTimeRecordPTO(pPTOID, CDate(.Item("StartDate")).ToShortDateString, .Item("EmployeeID") & "", gf_ConvertNumToUSDecimal(.Item("TotalHours") & ""), False, Val(.Item("CompTimeHours") & "") > 0)
            End With
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

End Module
