Imports System.Data.OleDb

Partial Public Module mdlGProc

    ''' <summary>
    ''' Refreshes the stored definitions of the planning views (EPD...) after the settings they
    ''' read were saved (SQL Server only); pConn Nothing: the session's connection, the one used.
    ''' </summary>
    Public Sub gp_RebuildEPDViews(ByVal pConn As OleDbConnection)
        lp_ForEachObject("SELECT name FROM sys.views WHERE name LIKE 'EPD%';",
                         Function(cn, sName) lf_Command(cn, "EXEC sp_refreshview ?;", sName), False, "Views", "gp_RebuildEPDViews")
    End Sub

End Module
