' Defines two contracts for an expense log entry: ExpenseLogData, the full record, and
' SaveExpenseEntry, a narrower shape sharing most of its fields. No member sets an Order, so the
' serializer writes members in alphabetical order, and renaming a field moves its element as well
' as renaming it.
Imports System.Runtime.Serialization
<DataContract(Name:="ExpenseLog", [Namespace]:="")> _
  Public Class ExpenseLogData
    ''' <summary>
    ''' Guid.Empty when never assigned, since Guid is a structure.
    ''' </summary>
    <DataMember()> _
    Public ELID As Guid

    <DataMember()> _
    Public ELDate As Date

    <DataMember()> _
    Public EmployeeID As String

    <DataMember()> _
    Public ProjectID As String

    <DataMember()> _
    Public ExpID As String

    <DataMember()> _
    Public ELUnits As Decimal

    <DataMember()> _
    Public ELCost As Decimal

    <DataMember()> _
    Public ELCostAmt As Decimal

    <DataMember()> _
    Public ELMarkup As Decimal

    <DataMember()> _
    Public ELChgAmt As Decimal

    <DataMember()> _
    Public ELDescription As String

    <DataMember()> _
    Public ELBillable As Boolean

    ''' <summary>
    ''' Integer here, while ELBillable and ELReimbursable are Booleans.
    ''' </summary>
    <DataMember()> _
    Public IsApproved As Integer

    <DataMember()> _
    Public ELBillStatus As String

    <DataMember()> _
    Public Message As String

    <DataMember()> _
    Public ELApprovalStatus As Integer

    <DataMember()> _
    Public ELMemo As String

    <DataMember()>
    Public HasLinkedFiles As Integer

    <DataMember()>
    Public ELApprovedBy As String

    <DataMember()>
    Public ELReimbursable As Boolean

    <DataMember()>
    Public TransactionID As Guid
  End Class


    ''' <summary>
    ''' Drops IsApproved, ELBillStatus, HasLinkedFiles, ELApprovedBy and TransactionID from
    ''' ExpenseLogData and adds ToBeDeleted, so those fields cannot be sent in this shape.
    ''' </summary>
    <DataContract(Name:="SaveExpenseEntry", [Namespace]:="")> _
  Public Class SaveExpenseEntry
    <DataMember()> _
    Public ELID As Guid

    <DataMember()> _
    Public ELDate As Date

    <DataMember()> _
    Public EmployeeID As String

    <DataMember()> _
    Public ProjectID As String

    <DataMember()> _
    Public ExpID As String

    <DataMember()> _
    Public ELUnits As Decimal

    <DataMember()> _
    Public ELCost As Decimal

    <DataMember()> _
    Public ELCostAmt As Decimal

    <DataMember()> _
    Public ELMarkup As Decimal

    <DataMember()> _
    Public ELChgAmt As Decimal

    <DataMember()> _
    Public ELDescription As String

    <DataMember()> _
    Public ELBillable As Boolean

    ''' <summary>
    ''' False when a sender omits it, as with any Boolean member.
    ''' </summary>
    <DataMember()>
    Public ToBeDeleted As Boolean

    <DataMember()> _
    Public Message As String

    <DataMember()> _
    Public ELApprovalStatus As Integer

    <DataMember()> _
    Public ELMemo As String

    <DataMember()>
    Public ELReimbursable As Boolean
  End Class
