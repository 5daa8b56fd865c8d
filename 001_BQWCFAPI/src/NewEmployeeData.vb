' Carries the fields for a new employee under the contract name NewEmployee; lower-case member
' names such as fName appear exactly so in serialized data.
Imports System.Runtime.Serialization
<DataContract(Name:="NewEmployee", [Namespace]:="")> _
Public Class NewEmployeeData
  <DataMember()> _
  Public EmpID As String

  <DataMember()> _
  Public adID As String

  <DataMember()> _
  Public fName As String

  <DataMember()> _
  Public lName As String

  <DataMember()> _
  Public email As String

  <DataMember()> _
  Public companyName As String

  <DataMember()> _
  Public empUserType As Integer

  <DataMember()> _
  Public isVendor As Integer
End Class
