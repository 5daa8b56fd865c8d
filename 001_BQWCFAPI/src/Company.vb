' Carries a company's name, address, phone, fax, email and country as a data contract; the empty
' namespace leaves each field name as a bare, unqualified element name.
Imports System.Runtime.Serialization
<DataContract(Name:="Company", [Namespace]:="")> _
  Public Class Company
  <DataMember()> _
  Public coName As String

  <DataMember()> _
  Public coAddress As String

  <DataMember()> _
  Public coAddress2 As String

  <DataMember()> _
  Public coCity As String

  <DataMember()> _
  Public coState As String

  <DataMember()> _
  Public coZip As String

  <DataMember()> _
  Public coPhone As String

  <DataMember()> _
  Public coFax As String

  <DataMember()> _
  Public coEmail As String

  <DataMember()> _
  Public coCountry As String
End Class
