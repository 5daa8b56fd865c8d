' Stand-in for the hosting SOAP service (sign-in and accounts server) that 001's BQOHostWebServices
' proxy calls; start.sh serves it at /HostService/HostService.ashx. It holds no accounts: sign-in
' (DBConnect) and GetConnection answer a connection whose Message refuses, GetAccountDetailID answers
' empty, CreateNewAccount creates nothing, GetVersion answers its version. It answers in the
' namespace and element names of the request (SOAP 1.1, document/literal, wrapped).
Imports System.Web

Public Class HostService
    Implements IHttpHandler

    Private Shared ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    ' The namespace of the proxy's BQConnection type (001, CSBQWCFAPI.vb).
    Private Shared ReadOnly ConnectionNs As XNamespace = "http://VelroVioOnlineHost/"

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim call_ As XElement = XDocument.Load(context.Request.InputStream).Root.Element(Soap + "Body").Elements().First()
        Dim ns As XNamespace = call_.Name.Namespace, name As String = call_.Name.LocalName
        Dim answer As New XElement(ns + (name & "Response"))
        Select Case name
            Case "CreateNewAccount"
                answer.Add(New XElement(ns + "CreateNewAccountResult", "No account can be created on this host."), New XElement(ns + "strActID", ""))
            Case "GetAccountDetailID"
                answer.Add(New XElement(ns + "GetAccountDetailIDResult", ""))
            Case "GetVersion"
                answer.Add(New XElement(ns + "GetVersionResult", "1.0"))
            Case Else ' GetConnection, and DBConnect in its two forms (named after their parameters)
                answer.Add(Connection(ns + (name & "Result")))
        End Select
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.Write(New XDocument(New XElement(Soap + "Envelope", New XElement(Soap + "Body", answer))).ToString())
    End Sub

    Private Shared Function Connection(result As XName) As XElement
        Return New XElement(result, New XElement(ConnectionNs + "Message", "Unknown user or password: this host holds no accounts."),
                            New XElement(ConnectionNs + "HasMultipleDB", "false"))
    End Function
End Class
