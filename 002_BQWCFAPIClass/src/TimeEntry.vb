Imports System.Data.SqlClient
Imports System.Linq
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic

''' <summary>
''' TimeEntry class - used to save values of time entry table
''' </summary>
''' 
Public Class TimeEntry

#Region "Property Definition"

    ''' <summary>
    ''' Guid.Empty marks an entry whose ID has not been set; the constructor taking a Guid fills it.
    ''' </summary>
    Private _teid As Guid = Guid.Empty
    Public Property TEID() As Guid
        Get
            Return Me._teid
        End Get
        Set(value As Guid)
            Me._teid = value
        End Set
    End Property

    Private _employeeid As String = String.Empty
    Public Property EmployeeID() As String
        Get
            Return Me._employeeid
        End Get
        Set(value As String)
            Me._employeeid = value
        End Set
    End Property

    Private _projectid As String = String.Empty
    Public Property ProjectID() As String
        Get
            Return Me._projectid
        End Get
        Set(value As String)
            Me._projectid = value
        End Set
    End Property

    Private _activityid As String = String.Empty
    Public Property ActivityID() As String
        Get
            Return Me._activityid
        End Get
        Set(value As String)
            Me._activityid = value
        End Set
    End Property

    Private _tehours As Decimal = 0
    Public Property TEHours() As Decimal
        Get
            Return Me._tehours
        End Get
        Set(value As Decimal)
            Me._tehours = value
        End Set
    End Property

    ''' <summary>
    ''' Date.MinValue stands for no date set.
    ''' </summary>
    Private _tedate As Date = Date.MinValue
    Public Property TEDate() As Date
        Get
            Return Me._tedate
        End Get
        Set(value As Date)
            Me._tedate = value
        End Set
    End Property

    Private _tedescription As String = String.Empty
    Public Property TEDescription() As String
        Get
            Return Me._tedescription
        End Get
        Set(value As String)
            Me._tedescription = value
        End Set
    End Property

    ''' <summary>
    ''' Only stored here; nothing in this class deletes a row based on it.
    ''' </summary>
    Private _tobedeleted As Boolean = False
    Public Property ToBeDeleted() As Boolean
        Get
            Return Me._tobedeleted
        End Get
        Set(value As Boolean)
            Me._tobedeleted = value
        End Set
    End Property

#End Region

#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(teid As Guid)
        _teid = teid
    End Sub
#End Region

#Region "Functions"
    ''' <summary>
    ''' Returns the employee's time entries as a DataTable, or Nothing when building or running the
    ''' query throws; it does not read the properties above.
    ''' </summary>
    Public Shared Function GetTimeEntry(ByVal cnGlobal As SqlClient.SqlConnection, pEmployeeID As String, pLastUpdated As String, pWhereClause As String, webSuiteVersion As Integer) As DataTable
        Dim dt As DataTable = Nothing
        Dim sqlstr As String
        Try

            ' TOP combined with the ORDER BY LastUpdated DESC at the end keeps the most recently
            ' updated rows, and NULL stamps sort last, so they are dropped first. A limit of 50 on
            ' 80 matching entries drops the 30 oldest.
            sqlstr = "SELECT TOP " & clsGlobalProc.maxNumberOfRecords & " TEID, EmployeeID, ProjectID,ActivityID,TEHours,TEDescription,TEDate, TEBill, TEOT, TEPosted,"
            ' 'P' becomes Billed, and any other value, NULL included, becomes Not Billed.
            sqlstr += " TEBillStatus = CASE " & _
                    " WHEN TEBillStatus = 'P' THEN 'Billed' " & _
                    " ELSE 'Not Billed' END, "
            sqlstr += " ApprovalStatus, TEMemo, HasLinkedFiles, ApprovedBy,aHours "

            ' Versions 16 and above get five extra columns, while 15 omits them, so callers must
            ' handle both column sets.
            If Not webSuiteVersion < 16 Then
                sqlstr += " , TransactionID, VendorBillID, ApTransactionID, StartTime,StopTime"
            End If

            sqlstr += " FROM TimeEntry "
            ' Quotes in the ID are doubled so it stays one SQL literal.
            sqlstr += "WHERE (EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "') "
            'LastUpdated
            If pLastUpdated <> "" Then
                sqlstr += "AND  ((LastUpdated > '" & Replace(pLastUpdated, "'", "''") & "') OR (LastUpdated IS NULL) )"
            End If
            If pWhereClause <> "" Then
                ' The employee filter is always present, so the caller's condition is always
                ' joined with AND; parentheses keep an OR inside it from widening that filter.
                sqlstr += "AND "
                sqlstr += "(" & pWhereClause & ")"
            End If
            sqlstr += " ORDER BY LastUpdated DESC;"
            '------------------------------------------------------------------------------------------

            dt = clsGlobalProc.gf_GetDataTableSQL(sqlstr, cnGlobal)

        Catch ex As Exception
            ' Logged and not rethrown; dt stays Nothing when the query itself fails.
            mdlGlobal.gp_LogExceptionHandler(ex, False, "")
        End Try
        Return dt
    End Function

#End Region

End Class
