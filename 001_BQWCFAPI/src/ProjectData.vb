' Carries a project's ID, name, client, street, zip and flags under the contract name Project.
Imports System.Runtime.Serialization
<DataContract(Name:="Project", [Namespace]:="")> _
  Public Class ProjectData
    <DataMember()> _
    Public ProjID As String

    <DataMember()> _
    Public ProjName As String

    <DataMember()> _
    Public ClientID As String

    ''' <summary>
    ''' IsTEProj and IsELProj are strings, while the memo-required flags below are Booleans, so the
    ''' two kinds serialize differently.
    ''' </summary>
    <DataMember()> _
    Public IsTEProj As String

    <DataMember()> _
    Public IsELProj As String

    <DataMember()>
    Public Message As String

    <DataMember()>
    Public ProjStreet As String

    <DataMember()>
    Public ProjZip As String

    <DataMember()>
    Public TEMemoRequired As Boolean

    <DataMember()>
    Public ELMemoRequired As Boolean

    <DataMember()>
    Public EFS As String

  End Class
