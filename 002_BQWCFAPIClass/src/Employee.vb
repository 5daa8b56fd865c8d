Imports System.Data.SqlClient
#Region "Class Definitions"
Public Class Employee

    Private _empid As String = String.Empty
    Private _empFName As String = String.Empty
    Private _empLName As String = String.Empty
    Private _empBillRate As Decimal = 0
    Private _empCostRate As Decimal = 0

    Public Sub New()

    End Sub

    Public Sub New(ByVal empid As String)
        Me._empid = empid
    End Sub

#Region "Public Properties"
    Public Property EMPID() As String
        Get
            Return _empid
        End Get
        Set(ByVal Value As String)
            _empid = Value
        End Set
    End Property

    Public Property EmpFName() As String
        Get
            Return _empFName
        End Get
        Set(ByVal Value As String)
            _empFName = Value
        End Set
    End Property

    Public Property EmpLName() As String
        Get
            Return _empLName
        End Get
        Set(ByVal Value As String)
            _empLName = Value
        End Set
    End Property

    Public Property EmpBillRate() As Decimal
        Get
            Return _empBillRate
        End Get
        Set(ByVal Value As Decimal)
            _empBillRate = Value
        End Set
    End Property
    Public Property EmpCostRate() As Decimal
        Get
            Return _empCostRate
        End Get
        Set(ByVal Value As Decimal)
            _empCostRate = Value
        End Set
    End Property

#End Region

#Region "Shared DB Methods"
    Public Shared Function GetEmployee(ByVal cnGlobal As SqlConnection, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pWhereClause As String) As DataTable
        Dim therows As DataTable = Nothing
        Try
            Dim SQLstr As String = "SELECT * FROM ("
            SQLstr += "SELECT  TOP " & clsGlobalProc.maxNumberOfRecords & " EmployeeID, EmpLName, EmpFName,EmpBillRate,EmpCostRate "
            SQLstr += "FROM Employee "
            SQLstr += "WHERE Status = 'Active'"

            If Not pLastUpdated = "" Then
                SQLstr += " AND ( (LastUpdated > '" & Replace(pLastUpdated, "'", "''") & "') OR (LastUpdated IS NULL) ) "
            End If

            If Not pWhereClause = "" Then
                SQLstr += " AND (" & pWhereClause & ")"
            End If
            SQLstr += " ORDER BY LastUpdated DESC)"
            SQLstr += " EmpTemp ORDER BY EmployeeID ASC;"
            therows = clsGlobalProc.gf_GetDataTableSQL(SQLstr, cnGlobal)
        Catch ex As Exception
            clsGlobalProc.gp_LogExceptionHandler(ex, False, "")
        End Try
        Return therows
    End Function
    Public Shared Function GetAllEmployee(ByVal cnGlobal As SqlConnection, ByVal detailType As String, ByVal GetVendors As Boolean) As DataTable
        Try
            Dim SQLstr As String = String.Empty
            If detailType.Equals("Profile") Then
                SQLstr = "SELECT EmployeeID + ' |. ' + case when EmpFName is NULL  then 'Required' else EmpFName  end   + ' |. ' + case when EmpLName is NULL  then 'Required' else EmpLName  end   + ' |. ' +  case when EmpEmail is NULL  then 'No Email' else EmpEmail  end  AS EmpDetail, EmployeeID FROM Employee WHERE Status='Active'"
            ElseIf detailType.Equals("OnlineLinked") Then
                SQLstr = "SELECT EmployeeID + ' | ' + case when EmpFName is NULL  then '' else EmpFName  end   + ' ' + case when EmpLName is NULL  then '' else EmpLName  end   + ' | ' +  case when EmpEmail is NULL  then 'No Email' else EmpEmail  end + ' | ' + case when OnlineActID is NULL then '(Not Linked)' else '(Linked)' end  AS EmpDetail, EmployeeID FROM Employee WHERE Status='Active'"
            End If
            If Not GetVendors Then
                SQLstr += " AND IsSub = 0 "
            End If
            SQLstr += " ORDER BY EmployeeID;"
            Dim tblEmployee As DataTable = clsGlobalProc.gf_GetDataTableSQL(SQLstr, cnGlobal)
            Return tblEmployee
        Catch ex As Exception
            clsGlobalProc.gp_LogExceptionHandler(ex, False, "")
        End Try
        Return Nothing
    End Function
#End Region

End Class


#End Region
