Imports System.Data.SqlClient
#Region "Class Definitions"

''' <summary>
''' Holds one expense item's ID, description and billable flag; the shared GetExpense returns
''' expense rows as a DataTable, filtered by the shared security settings below.
''' </summary>
Public Class Expense

    Private _expid As String = String.Empty
    Private _expDesc As String = String.Empty
    Private _expBillable As Short = 0

    ''' <summary>
    ''' Shared by every instance and every call in the process: GetExpense reads both, so they must
    ''' be set before it runs, and a change affects all later calls.
    ''' </summary>
    Private Shared _isSecurityOn As Boolean
    Private Shared _ELSecurity As String = String.Empty


    Public Sub New()
    End Sub

    Public Sub New(ByVal expid As String)
        Me._expid = expid
    End Sub

#Region "Public Properties"

    Public Property ExpID() As String
        Get
            Return _expid
        End Get
        Set(ByVal Value As String)
            _expid = Value
        End Set
    End Property

    Public Property ExpDesc() As String
        Get
            Return _expDesc
        End Get
        Set(ByVal Value As String)
            _expDesc = Value
        End Set
    End Property

    Public Property ExpBillable() As Short
        Get
            Return _expBillable
        End Get
        Set(ByVal Value As Short)
            _expBillable = Value
        End Set
    End Property
    Public Shared Property isSecurityOn() As Boolean
        Get
            Return _isSecurityOn
        End Get
        Set(ByVal Value As Boolean)
            _isSecurityOn = Value
        End Set
    End Property
    Public Shared Property ELSecurity() As String
        Get
            Return _ELSecurity
        End Get
        Set(ByVal Value As String)
            _ELSecurity = Value
        End Set
    End Property
#End Region

#Region "Shared DB Methods"

    ''' <summary>
    ''' Builds one SQL string and runs it through gf_GetDataTableSQL; an empty pLastUpdated or
    ''' pWhereClause adds no filter, and pWhereClause is appended as written inside parentheses, so
    ''' it must be a complete SQL condition on Expense columns.
    ''' </summary>
    Public Shared Function GetExpense(ByVal cnGlobal As SqlConnection, ByVal pEmployeeID As String, ByVal pLastUpdated As String, pProjectID As String, ByVal pWhereClause As String) As DataTable
        Dim therows As DataTable = Nothing
        ' Declared outside the Try and left False unless the employee-control branch sets it,
        ' which makes the condition before the WHERE tail true on every other path.
        Dim blnIsProjectControlTraidtionalList As Boolean
        Try
            Dim SQLstr As String
            Dim blnSkipEmployeeListControl As Boolean

            If _isSecurityOn Then
                'Skip employee control when it is off or first thing at sec level
                blnSkipEmployeeListControl = mdlGlobal.gf_SkipEmployeeControl(_ELSecurity, "10")
            Else
                blnSkipEmployeeListControl = True
            End If

            ' The inner TOP query takes the newest maxNumberOfRecords rows by LastUpdated, and the
            ' outer SELECT re-sorts them by ExpID; the alias ExpTemp and the closing parenthesis
            ' are added after the WHERE tail.
            SQLstr = "SELECT * FROM ( "
            SQLstr += "SELECT TOP " & clsGlobalProc.maxNumberOfRecords & " ExpID, ExpDescription, ExpBillable,Reimbursable,ExpCost,Exp_Memo FROM Expense "
            Dim ProjectControlStrings As String = ""

            If Not blnSkipEmployeeListControl Then
                blnIsProjectControlTraidtionalList = mdlGlobal.gf_ProjectControlOnTopOfEmployeeControl(_ELSecurity, "10")

                ' If Project Control has Active lists
                If blnIsProjectControlTraidtionalList Then
                    ' Trim raises on a Nothing pProjectID; the Catch then logs it and the method
                    ' returns Nothing.
                    ProjectControlStrings = mdlGlobal.gf_GetProjectCtrlItems(3, pProjectID.Trim, cnGlobal)
                End If

                If blnIsProjectControlTraidtionalList AndAlso ProjectControlStrings <> "" Then
                    ' Replaces the whole string built above, so this query has no TOP wrapper and
                    ' gets no LastUpdated or pWhereClause filter; a row must be in both the
                    ' employee's and the project's control lists with ControlType 3.
                    SQLstr = "SELECT Expense.ExpID, Expense.ExpDescription, Expense.ExpBillable,Expense.Reimbursable,Expense.ExpCost,Exp_Memo"
                    SQLstr += " FROM (Expense "
                    SQLstr += " INNER JOIN EmployeeControl ON EmployeeControl.ControlID = Expense.ExpID)"

                    SQLstr += " INNER JOIN ProjectControl ON Expense.ExpID = ProjectControl.ControlID "
                    SQLstr += " WHERE EmployeeControl.ControlType=3 AND EmployeeControl.EmployeeID='" & Replace(pEmployeeID, "'", "''") & "'"
                    SQLstr += " AND (isInActive = 0 OR isInActive IS NULL)"

                    SQLstr += " AND (ProjectControl.Controltype=3 AND ProjectControl.ProjectID='" & Replace(pProjectID.Trim, "'", "''") & "') "
                    SQLstr += " ORDER BY ExpID "
                Else
                    ' Joins to the expense IDs listed for this employee with ControlType 3;
                    ' doubling single quotes keeps the ID inside its SQL literal, e.g. AB'C
                    ' becomes 'AB''C'.
                    SQLstr += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 3 AND EmployeeControl.EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "') EC "
                    SQLstr += "ON Expense.ExpID = EC.ControlID "

                End If
            Else
                ' The IsNullOrEmpty test runs first, so a Nothing or empty project ID never
                ' reaches gf_IsProjectControlOn and no project join is added.
                If (Not String.IsNullOrEmpty(pProjectID) AndAlso mdlGlobal.gf_IsProjectControlOn(pProjectID, pEmployeeID, 3, cnGlobal)) Then
                    SQLstr += "INNER JOIN (SELECT ControlID FROM ProjectControl WHERE  ControlType = 3 AND ProjectControl.ProjectID = '" & Replace(pProjectID, "'", "''") & "') dProjectControl "
                    SQLstr += "ON Expense.ExpID  = dProjectControl.ControlID "
                End If
            End If
            ' Or evaluates both sides; the tail is skipped only when the project list branch above
            ' built its own complete query.
            If blnIsProjectControlTraidtionalList = False Or ProjectControlStrings = "" Then
                SQLstr += "WHERE IsInActive=0 "

                If Not pLastUpdated = "" Then
                    ' Rows whose LastUpdated is NULL are returned whatever pLastUpdated holds.
                    SQLstr += "AND ((LastUpdated > '" & Replace(pLastUpdated, "'", "''") & "') OR (LastUpdated IS NULL) )"
                End If

                If Not pWhereClause = "" Then
                    SQLstr += " AND (" & pWhereClause & ")"
                End If
                ' ORDER BY is allowed inside the derived table because it has TOP; the final order
                ' comes from the outer ORDER BY ExpID.
                SQLstr += " ORDER BY LastUpdated DESC) "
                SQLstr += " ExpTemp ORDER BY ExpID ASC; "
            End If

            therows = clsGlobalProc.gf_GetDataTableSQL(SQLstr, cnGlobal)

        Catch ex As Exception
            ' The exception is logged and not rethrown, so callers receive Nothing on any failure
            ' and must check for it.
            mdlGlobal.gp_LogExceptionHandler(ex, False, "")
        End Try
        Return therows
    End Function


#End Region

End Class


#End Region
