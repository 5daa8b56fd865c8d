' Carries one expense type's ID, description, flags, cost and memo under the contract name
' Expense.
Imports System.Runtime.Serialization
<DataContract(Name:="Expense", [Namespace]:="")> _
  Public Class ExpenseData
    <DataMember()> _
    Public ExpID As String

    <DataMember()> _
    Public ExpDesc As String

    ''' <summary>
    ''' Serializes as a number, unlike the Boolean ExpReimbursable.
    ''' </summary>
    <DataMember()> _
    Public ExpBillable As Short

    <DataMember()>
    Public ExpReimbursable As Boolean

    <DataMember()> _
    Public ExpCost As Decimal

    <DataMember()> _
    Public Memo As String

    <DataMember()>
    Public Message As String
  End Class
