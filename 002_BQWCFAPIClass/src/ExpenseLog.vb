Imports System.Data.SqlClient
#Region "Class Definitions"

''' <summary>
''' Holds one expense log entry; the shared GetExpenseLog reads one employee's ExpenseLog rows as a
''' DataTable.
''' </summary>
Public Class ExpenseLog

    Private _elid As Guid = Guid.Empty
    Private _employeeid As String = String.Empty
    Private _projectid As String = String.Empty
    Private _expid As String = String.Empty
    ''' <summary>
    ''' Starts at 1 rather than 0, so a new entry counts one unit until set.
    ''' </summary>
    Private _elunits As Decimal = 1
    Private _eldescription As String = String.Empty
    Private _eldate As Date = Date.MinValue
    Private _elchgamt As Decimal 'Expense Total Amount
    Public Sub New()

    End Sub

    Public Sub New(ByVal elid As Guid)
        Me._elid = elid
    End Sub

#Region "Public Properties"
    Public Property ELID() As Guid
        Get
            Return _elid
        End Get
        Set(ByVal Value As Guid)
            _elid = Value
        End Set
    End Property

    Public Property EmployeeID() As String
        Get
            Return _employeeid
        End Get
        Set(ByVal Value As String)
            _employeeid = Value
        End Set
    End Property

    Public Property ProjectID() As String
        Get
            Return _projectid
        End Get
        Set(ByVal Value As String)
            _projectid = Value
        End Set
    End Property

    Public Property ExpID() As String
        Get
            Return _expid
        End Get
        Set(ByVal Value As String)
            _expid = Value
        End Set
    End Property

    Public Property ELUnits() As Decimal
        Get
            Return _elunits
        End Get
        Set(ByVal Value As Decimal)
            _elunits = Value
        End Set
    End Property

    Public Property ELDate() As Date
        Get
            Return _eldate
        End Get
        Set(ByVal Value As Date)
            _eldate = Value
        End Set
    End Property

    Public Property ELDescription() As String
        Get
            Return _eldescription
        End Get
        Set(ByVal Value As String)
            _eldescription = Value
        End Set
    End Property
    Public Property ELChgAmt() As Decimal
        Get
            Return _elchgamt
        End Get
        Set(value As Decimal)
            _elchgamt = value
        End Set
    End Property
#End Region

#Region "Shared DB Methods"

    ''' <summary>
    ''' Returns up to maxNumberOfRecords rows for pEmployeeID, newest LastUpdated first; an empty
    ''' pLastUpdated or pWhereClause adds no filter, and pWhereClause is inserted as written, so it
    ''' must be a complete SQL condition.
    ''' </summary>
    Public Shared Function GetExpenseLog(ByVal cnGlobal As SqlConnection, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pWhereClause As String, ByVal webSuiteVersion As Integer) As DataTable
        Dim therows As DataTable = Nothing
        Try
            Dim SQLstr As String = "SELECT  TOP " & clsGlobalProc.maxNumberOfRecords & "  ELID,EmployeeID,ProjectID,ExpID,ELUnits,ELCost,"
            ' ELCostAmt is computed in the query as unit cost times units, e.g. ELCost 12.5 and
            ' ELUnits 3 give 37.5000 after the cast to four decimal places.
            SQLstr += " CAST(ELCOST*ELUnits AS DECIMAL(32,4)) AS ELCostAmt,ELMarkup,ELDescription,ELBillable,ELDate,ELChgAmt, ELPosted,"

            ' Returns a label instead of the stored code: only 'P' maps to 'Billed', and any other
            ' value, NULL included, falls to the ELSE branch.
            SQLstr += " ELBilled = CASE "
            SQLstr += " WHEN ELBilled = 'P' THEN 'Billed' "
            SQLstr += " ELSE 'Not Billed' END, "
            SQLstr += " ApprovalStatus, ELMemo, HasLinkedFiles,ApprovedBy,Reimbursable "

            ' The three extra columns appear only for webSuiteVersion 16 or higher, so a caller
            ' passing 15 gets a DataTable without them; the leading comma continues the list
            ' above, which ends without one.
            If (webSuiteVersion >= 16) Then
                SQLstr += " , TransactionID, VendorBillID, ApTransactionID "
            End If

            SQLstr += "FROM ExpenseLog "


            SQLstr += "WHERE (EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "') "

            ' Rows with a NULL LastUpdated are included whatever pLastUpdated holds.
            If Not pLastUpdated = "" Then
                SQLstr += "AND ( (LastUpdated > '" & Replace(pLastUpdated, "'", "''") & "') OR (LastUpdated IS NULL) )"
            End If

            If Not pWhereClause = "" Then
                SQLstr += "AND "
                SQLstr += "(" & pWhereClause & ")"
            End If
            SQLstr += " ORDER BY LastUpdated DESC;"

            therows = clsGlobalProc.gf_GetDataTableSQL(SQLstr, cnGlobal)

        Catch ex As Exception
            ' Logged and not rethrown, so callers get Nothing on failure.
            clsGlobalProc.gp_LogExceptionHandler(ex, False, "")
        End Try
        Return therows
    End Function


#End Region

End Class


#End Region
