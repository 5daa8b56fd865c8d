' Carries the result of a user check: IDs, a token, status text, approval settings, decimal-place
' counts and a URL. Its contract sets no Namespace, so unlike the others it takes the serializer's
' default namespace built from the CLR namespace.
Imports System.Web
Imports System.Data.SqlClient
Imports System.Runtime.Serialization
<DataContract(Name:="ValidateUser")> _
Public Class ValidateUser
  <DataMember()> _
  Public UserID As String

  <DataMember()> _
  Public TokenString As String

  <DataMember()> _
  Public EmployeeID As String

  <DataMember()> _
  Public StatusMessage As String

  <DataMember()> _
  Public SubmitTo As Integer

  <DataMember()> _
  Public AutoApproveTime As Boolean

  <DataMember()> _
  Public AutoApproveExpense As Boolean

  <DataMember()> _
  Public ProductVersion As Integer

  <DataMember()>
  Public DecimalPlacesAmount As Integer

  <DataMember()>
  Public DecimalPlacesUnits As Integer

  <DataMember()>
  Public DecimalPlacesRate As Integer

  <DataMember()>
  Public CoreAppAPIURL As String
End Class
