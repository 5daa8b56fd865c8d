' 005's names for the time entry classes of 002 (BQWCFAPIClass.BQTimeEntry), which work on SqlClient:
' the pages hand them the session's OleDb connection, and they run on its SqlClient twin (gf_SqlNative).
Namespace BQWS_TimeEntry
    Public Class TimeEntry
        Inherits BQWCFAPIClass.BQTimeEntry.TimeEntry
        ' Written to the saved entries where set: the class and classification 005 works out, and the AP bill an entry comes from.
        Public ClassID As String = ""
        Public ClassName As String = ""
        Public TEClassification As String = ""
        Public APTransactionID As String = ""
        ' False keeps the hours as given, unrounded to the minimum time increment.
        Public RedoHours As Boolean = True
        Private _cn As SqlClient.SqlConnection

        Public Sub New(ByVal Connection As Object, ByVal DatabaseType As BQWCFAPIClass.BQTimeEntry.DataBaseType)
            MyBase.New(gf_SqlNative(Connection), DatabaseType)
            _cn = gf_SqlNative(Connection)
        End Sub

        Public Property TEIncomeAccountID() As String
            Get
                Return IncomeAccountID
            End Get
            Set(ByVal Value As String)
                IncomeAccountID = Value
            End Set
        End Property
        Public Property TEExpenseAccountID() As String
            Get
                Return ExpenseAccountID
            End Get
            Set(ByVal Value As String)
                ExpenseAccountID = Value
            End Set
        End Property
        ''' <summary>First day of the week (1 Sunday ... 7 Saturday) of the comp time and overtime weeks.</summary>
        Public WriteOnly Property FirstDayOfWeek() As Integer
            Set(ByVal Value As Integer)
                ComputeCompTime.FirstDayOfWeek = Value
            End Set
        End Property
        Public WriteOnly Property EvaluateApplyToBHoursOnly() As Boolean
            Set(ByVal Value As Boolean)
                ApplyTimeIncrToBHrsOnly = Value
            End Set
        End Property

        ''' <summary>Saves as 002's class does, then writes the fields above to the new entries. pMoreOptions ("TODO", or "" for an AP item) changes nothing here.</summary>
        Public Overloads Function InsertTimeEntry(ByVal pMoreOptions As String) As Boolean
            If Not RedoHours Then MinimumTimeIncrement = 0
            Return InsertTimeEntry() AndAlso lf_WriteFields(InsertedGUIDArray)
        End Function

        ''' <summary>Updates as 002's class does; with pWriteFields the fields above are written to the entry too.</summary>
        Public Overloads Function UpdateTimeEntry(ByVal PrevHrs As Double, ByVal pWriteFields As Boolean) As Boolean
            If Not RedoHours Then MinimumTimeIncrement = 0
            Return UpdateTimeEntry(PrevHrs) AndAlso (Not pWriteFields OrElse lf_WriteFields(TEID))
        End Function

        Private Function lf_WriteFields(ByVal pTEIDs As String) As Boolean
            Dim sSet As String = If(ClassID <> "", ", ClassID = @ClassID", "") & If(TEClassification <> "", ", Classification = @Classification", "") &
                If(APTransactionID <> "", ", APTransactionID = @APTransactionID", "")
            If sSet = "" Then Return True
            Dim bOpen As Boolean = _cn.State = ConnectionState.Closed
            Try
                If bOpen Then _cn.Open()
                For Each sID As String In pTEIDs.Split(","c)
                    Using cmd As New SqlClient.SqlCommand("UPDATE TimeEntry SET " & sSet.Substring(2) & " WHERE TEID = @TEID", _cn)
                        cmd.Parameters.AddWithValue("@TEID", New Guid(sID))
                        If ClassID <> "" Then cmd.Parameters.AddWithValue("@ClassID", New Guid(ClassID))
                        If TEClassification <> "" Then cmd.Parameters.AddWithValue("@Classification", TEClassification)
                        If APTransactionID <> "" Then cmd.Parameters.AddWithValue("@APTransactionID", New Guid(APTransactionID))
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                Return True
            Catch ex As Exception
                gp_LogExceptionHandler(ex)
                Return False
            Finally
                If bOpen Then _cn.Close()
            End Try
        End Function
    End Class

    Public Class GeneralTimeEntry
        Inherits BQWCFAPIClass.BQTimeEntry.GeneralTimeEntry
        Public Sub New(ByVal Connection As Object)
            MyBase.New(gf_SqlNative(Connection))
        End Sub
    End Class

    Public Class RatesForTimeEntry
        Inherits BQWCFAPIClass.BQTimeEntry.RatesForTimeEntry
        Public Sub New(ByVal Connection As Object)
            MyBase.New(gf_SqlNative(Connection))
        End Sub
    End Class

    ''' <summary>TimeEntry.ApprovalStatus, the numbers of tCONSTANTS.</summary>
    Public Enum TimeEntryApprovalStatus
        Submitted = tCONSTANTS.ConstApprovalStatusSubmitPending
        Approved = tCONSTANTS.ConstApprovalStatusApproved
        WriteApproved = tCONSTANTS.ConstApprovalStatusResubmitPending
        NotApproved = tCONSTANTS.ConstApprovalStatusNotApproved
    End Enum
End Namespace

Namespace BQWS_EmployeeProjectData
    Public Class EmployeeProjectData
        Inherits BQWCFAPIClass.BQTimeEntry.EmployeeProjectData
        Public Sub New(ByVal Connection As Object, ByVal DatabaseType As BQWCFAPIClass.BQTimeEntry.DataBaseType)
            MyBase.New(gf_SqlNative(Connection), DatabaseType)
        End Sub
    End Class
End Namespace
