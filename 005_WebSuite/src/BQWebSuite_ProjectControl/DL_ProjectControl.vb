Imports System.Data.OleDb
Imports WebSuite.BQENUMS

Namespace BQWebSuite_ProjectControl

    ''' <summary>
    ''' One row of project control (the employees, activities and expenses a project allows, table
    ''' ProjectControl) or of employee control (the projects, activities and expenses an employee may
    ''' use, table EmployeeControl), added or removed on the session's database.
    ''' </summary>
    Public Class DL_ProjectControl
        Public Property DatabaseType As BQWS_DataBaseType
        Public Property ControlID As String = ""
        Public Property ProjectID As String = ""
        Public Property EmployeeID As String = ""
        Public Property EClassification As String = ""
        Public Property Billable As Boolean = True
        ''' <summary>A BQWS_ProjectControlType value.</summary>
        Public Property ControlType As Integer

        ''' <summary>EmployeeControl numbers its types project 1, activity 2, expense 3.</summary>
        Private ReadOnly Property EmployeeControlType As Integer
            Get
                Return If(ControlType = BQWS_ProjectControlType.Project, BQWS_EmployeeControlType.Project, ControlType)
            End Get
        End Property

        Private Function Run(ByVal pSQL As String, ByVal ParamArray pValues() As Object) As Object
            Return lf_Scalar(Nothing, pSQL, pValues)
        End Function

        ''' <summary>Adds the item to the project unless it is there; pRowID "" takes a new ID.</summary>
        Public Sub InsertPCItem(ByVal pRowID As String)
            If CInt(Run("SELECT COUNT(*) FROM ProjectControl WHERE ProjectID = ? AND ControlType = ? AND ControlID = ?;", ProjectID, ControlType, ControlID)) > 0 Then Exit Sub
            Run("INSERT INTO ProjectControl(ProjectControlID, ProjectID, ControlType, ControlID, LastUpdated, Classification, Billable) VALUES(?, ?, ?, ?, ?, ?, ?);",
                If(pRowID = "", Guid.NewGuid(), Guid.Parse(pRowID)), ProjectID, ControlType, ControlID, Date.UtcNow, If(EClassification = "", DBNull.Value, EClassification), Billable)
        End Sub

        Public Sub DeletePCItem()
            Run("DELETE FROM ProjectControl WHERE ProjectID = ? AND ControlType = ? AND ControlID = ?;", ProjectID, ControlType, ControlID)
        End Sub

        ''' <summary>Gives the employee the item unless it has it; pRowID "" takes a new ID.</summary>
        Public Sub InsertECItem(ByVal pRowID As String)
            If CInt(Run("SELECT COUNT(*) FROM EmployeeControl WHERE EmployeeID = ? AND ControlType = ? AND ControlID = ?;", EmployeeID, EmployeeControlType, ControlID)) > 0 Then Exit Sub
            Run("INSERT INTO EmployeeControl(EmployeeControlID, EmployeeID, ControlType, ControlID, LastUpdated, Billable) VALUES(?, ?, ?, ?, ?, ?);",
                If(pRowID = "", Guid.NewGuid(), Guid.Parse(pRowID)), EmployeeID, EmployeeControlType, ControlID, Date.UtcNow, Billable)
        End Sub

        Public Sub DeleteECItem()
            Run("DELETE FROM EmployeeControl WHERE EmployeeID = ? AND ControlType = ? AND ControlID = ?;", EmployeeID, EmployeeControlType, ControlID)
        End Sub
    End Class

End Namespace
