' Defines two contracts for a time entry: TimeEntryData, the full record, and SaveTimeEntry, which
' omits IsApproved, TEBillStatus, HasLinkedFiles, TEApprovedBy and TransactionID and adds
' ToBeDeleted. Both keep StartTime and StopTime nullable.
Imports System.Runtime.Serialization
<DataContract(Name:="TimeEntry", [Namespace]:="")> _
  Public Class TimeEntryData
    ''' <summary>
    ''' Guid.Empty when never assigned.
    ''' </summary>
    <DataMember()> _
    Public TEID As Guid

    <DataMember()> _
    Public EmployeeID As String

    <DataMember()> _
    Public ProjectID As String

    <DataMember()> _
    Public ActivityID As String

    <DataMember()> _
    Public TEHours As Decimal

    <DataMember()> _
    Public TEDescription As String

    <DataMember()> _
    Public TEDate As Date

    <DataMember()> _
    Public TEBill As Boolean

    <DataMember()> _
    Public IsApproved As Integer

    <DataMember()> _
    Public TEBillStatus As String

    <DataMember()>
    Public TEOT As Boolean

    <DataMember()> _
    Public Message As String

    <DataMember()> _
    Public TEApprovalStatus As Integer

    <DataMember()> _
    Public TEMemo As String

    <DataMember()>
    Public HasLinkedFiles As Integer

    <DataMember()> _
    Public TEApprovedBy As String

    <DataMember()> _
    Public AHours As Decimal
  <DataMember()>
  Public TransactionID As Guid

  ''' <summary>
  ''' Nullable, so an unset value serializes as nil instead of zero, letting a client tell a missing
  ''' time from 0; TEHours and AHours are plain Decimals and default to 0.
  ''' </summary>
  <DataMember()> _
  Public StartTime As Nullable(Of Integer)

  <DataMember()> _
  Public StopTime As Nullable(Of Integer)
End Class


  ''' <summary>
  ''' Any field set only on TimeEntryData, such as TEApprovedBy, is not part of this contract and is
  ''' dropped when data is sent in this shape.
  ''' </summary>
  <DataContract(Name:="SaveTimeEntry", [Namespace]:="")> _
Public Class SaveTimeEntry
  <DataMember()> _
  Public TEID As Guid

  <DataMember()> _
  Public EmployeeID As String

  <DataMember()> _
  Public ProjectID As String

  <DataMember()> _
  Public ActivityID As String

  <DataMember()> _
  Public TEHours As Decimal

  <DataMember()> _
  Public TEDescription As String

  <DataMember()> _
  Public TEDate As Date

  <DataMember()> _
  Public TEBill As Boolean

  <DataMember()>
  Public TEOT As Boolean

  <DataMember()>
  Public ToBeDeleted As Boolean

  <DataMember()> _
  Public Message As String

  <DataMember()> _
  Public TEApprovalStatus As Integer

  <DataMember()> _
  Public TEMemo As String

  <DataMember()> _
  Public AHours As Decimal

  <DataMember()> _
  Public StartTime As Nullable(Of Integer)

  <DataMember()> _
  Public StopTime As Nullable(Of Integer)
End Class
