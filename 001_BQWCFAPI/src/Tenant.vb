' Holds six data contracts, all in the BQOWSWebService namespace rather than the empty namespace
' used by the other contract files, so clients must qualify their elements with it to match.
' ActivityData carries an activity's ID, description, billable value and memo; AccountData an
' account holder's contact and company details; LinkedFile one file reference tied to a record;
' WorkFlowData a workflow action on records; and ExpenseLogCost and BRINOMEXStringData each pair
' one value with Message.
Imports System.Runtime.Serialization
<DataContract(Name:="ActivityData", [Namespace]:="BQOWSWebService")> _
  Public Class ActivityData
    <DataMember()> _
    Public ActID As String

    <DataMember()> _
    Public ActDesc As String

    ''' <summary>
    ''' Integer here, while ExpenseData uses a Short for its billable value.
    ''' </summary>
    <DataMember()> _
    Public ActBillable As Integer

    <DataMember()> _
    Public Memo As String

    <DataMember()> _
    Public Message As String
End Class

<DataContract(Name:="AccountData", [Namespace]:="BQOWSWebService")> _
Public Class AccountData
  <DataMember()> _
  Public ActEmail As String

  <DataMember()> _
  Public ActFirstName As String

  <DataMember()> _
  Public ActLastName As String

  <DataMember()> _
  Public ActCompanyName As String

  <DataMember()> _
  Public ActPhone As String

  <DataMember()> _
  Public ActCountry As String

  <DataMember()> _
  Public ActIndustry As String
End Class

<DataContract(Name:="LinkedFile", [Namespace]:="BQOWSWebService")> _
Public Class LinkedFile
  <DataMember()> _
  Public LinkedFileID As String

  <DataMember()> _
  Public LinkedRecordID As String

  <DataMember()> _
  Public Description As String

  <DataMember()> _
  Public FileURL As String

  <DataMember()> _
  Public LastUpdated As Date

  <DataMember()> _
  Public Message As String
End Class

<DataContract(Name:="WorkFlowData", [Namespace]:="BQOWSWebService")> _
Public Class WorkFlowData
  ''' <summary>
  ''' A single string, so any list of record IDs travels packed into one value.
  ''' </summary>
  <DataMember()> _
  Public LinkedRecordIDList As String

  <DataMember()> _
  Public EntryType As Integer

  <DataMember()> _
  Public WorkFlowAction As Integer

  <DataMember()> _
  Public ActionBy As String

  <DataMember()> _
  Public SentTo As String

  <DataMember()> _
  Public Notes As String

  <DataMember()> _
  Public WorkFlowType As String
End Class

<DataContract(Name:="ExpenseLogCost", [Namespace]:="BQOWSWebService")> _
Public Class ExpenseLogCost
  <DataMember()> _
  Public CostRate As Decimal
  <DataMember()> _
  Public Message As String
End Class

<DataContract(Name:="BRINOMEXStringData", [Namespace]:="BQOWSWebService")> _
Public Class BRINOMEXStringData
  <DataMember()> _
  Public StringDataValue As String
  <DataMember()> _
  Public Message As String
End Class
