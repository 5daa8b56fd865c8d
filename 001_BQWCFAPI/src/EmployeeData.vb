' Carries one employee's ID, name and decimal bill and cost rates; serialized data is named
' Employee, from the contract, not EmployeeData.
Imports System.Runtime.Serialization
<DataContract(Name:="Employee", [Namespace]:="")> _
Public Class EmployeeData
    <DataMember()> _
    Public EmpID As String

    <DataMember()> _
    Public EmpFName As String

    <DataMember()> _
    Public EmpLName As String

    <DataMember()> _
    Public EmpBillRate As Decimal

    <DataMember()> _
    Public EmpCostRate As Decimal

    <DataMember()> _
    Public Message As String
End Class
