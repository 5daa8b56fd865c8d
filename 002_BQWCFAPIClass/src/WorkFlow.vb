Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Public Class WorkFlow
	Private _linkedRecordID As String
	Public Property LinkedRecordID() As String
		Get
			Return _linkedRecordID
		End Get
		Set(value As String)
			Me._linkedRecordID = value
		End Set
	End Property
	Private _entryType As Integer
	Public Property EntryType() As Integer
		Get
			Return _entryType
		End Get
		Set(value As Integer)
			Me._entryType = value
		End Set
	End Property
	''' <summary>
	''' The backing field is an Integer while the property is a String, so a set converts the text
	''' ("3" is stored as 3 and read back as "3"), and non-numeric text throws on set.
	''' </summary>
	Private _workFlowAction As Integer
	Public Property WorkFlowAction() As String
		Get
			Return _workFlowAction
		End Get
		Set(value As String)
			Me._workFlowAction = value
		End Set
	End Property
	Private _actionBy As String = String.Empty
	Public Property ActionBy() As String
		Get
			Return _actionBy
		End Get
		Set(value As String)
			Me._actionBy = value
		End Set
	End Property
	Private _sentTo As String
	Public Property SentTo() As String
		Get
			Return _sentTo
		End Get
		Set(value As String)
			Me._sentTo = value
		End Set
	End Property
	Private _notes As String = String.Empty
	Public Property Notes() As String
		Get
			Return _notes
		End Get
		Set(value As String)
			Me._notes = value
		End Set
	End Property
	Private _workFlowType As String
	Public Property WorkFlowType() As String
		Get
			Return _workFlowType
		End Get
		Set(value As String)
			Me._workFlowType = value
		End Set
	End Property
	''' <summary>
	''' Set once by the constructor and passed to every mdlGlobal call; this class never opens or
	''' closes it.
	''' </summary>
	Private _Connection As SqlConnection = Nothing
	Private _employeeID As String
	''' <summary>
	''' The EmployeeID of the submitted employee
	''' </summary>
	Public Property EmployeeID() As String
		Get
			Return _employeeID
		End Get
		Set(value As String)
			Me._employeeID = value
		End Set
	End Property
	Public Sub New(Connection As SqlConnection)
		_Connection = Connection
	End Sub
	''' <summary>
	''' Save common workflow for expense log and time entry
	''' </summary>
	Public Function SaveWorkflow() As String
		' EmployeeID, LinkedRecordID and EntryType feed both the recipient lookup and the write,
		' so they must be set before calling.
		Try
			' An empty or missing recipient falls back to the My Manager placeholder, which the
			' next step resolves.
			If String.IsNullOrEmpty(_sentTo) Then
				_sentTo = "[[My Manager]]"
			End If
			' Only the three bracketed placeholders are resolved to an ID through
			' gp_GetSubmitToID, and any other value is used as given. The field is overwritten, so
			' a later call reuses the resolved ID.
			If _sentTo.Equals("[[My Manager]]") Or _sentTo.Equals("[[Client Manager]]") Or _sentTo.Equals("[[Project Manager]]") Then
				'This function will return manager or senior manager as a sent to ID 
				_sentTo = mdlGlobal.gp_GetSubmitToID(_sentTo, _employeeID, _linkedRecordID, Me._entryType, _Connection)
			End If
			'---------------------------------------------------------------------------------------

			'save workflow
			If mdlGlobal.gf_WriteToWorkFlow(_linkedRecordID, _entryType, _workFlowAction, _employeeID, _sentTo, _notes, _workFlowType, Nothing, Nothing, "", -1, Nothing, _Connection) Then
				''update TE process flag based on workflow
				mdlGlobal.gf_UpdateTEELFromWorkFlow(_linkedRecordID, _entryType, _workFlowAction, _sentTo, _Connection)
				' Reached once gf_WriteToWorkFlow reports True and the follow-up update has run;
				' that update is skipped when the write fails.
				Return "Success"
			Else
				Return "Error in inserting data in WorkFlow"
			End If
		Catch ex As Exception
			clsGlobalProc.gp_LogExceptionHandler(ex, False, "")
			' Failures come back as a message string rather than an exception, so callers must
			' compare the result with "Success".
			Return "Error in inserting data in WorkFlow. Error: " & ex.Message
		End Try
	End Function
End Class
