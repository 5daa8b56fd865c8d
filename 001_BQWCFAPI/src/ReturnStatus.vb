' Pairs a Guid identifier with message text, named ReturnStatus.
Imports System.Runtime.Serialization
<DataContract(Name:="ReturnStatus", [Namespace]:="")> _
  Public Class ReturnStatus
    <DataMember()> _
    Public ID As Guid

    <DataMember()> _
    Public Message As String
End Class
