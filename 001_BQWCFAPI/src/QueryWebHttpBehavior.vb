Imports System.ServiceModel.Channels
Imports System.ServiceModel.Configuration
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.ServiceModel.Web
Imports System.Text.RegularExpressions

''' <summary>
''' The endpoint's webHttp behaviour (web.config: webHttpQuery). Mono's UriTemplate unescapes the
''' whole query before it splits it at "&amp;" and "=", and matches names case-sensitively, so a value
''' holding an escaped "=" (as each encrypted part of a token ends) comes cut short. Here each query
''' parameter the operation's template names is read again from the request on its own, names
''' without regard to case.
''' </summary>
Public Class QueryWebHttpBehavior
    Inherits WebHttpBehavior

    Protected Overrides Function GetRequestDispatchFormatter(operationDescription As OperationDescription, endpoint As ServiceEndpoint) As IDispatchMessageFormatter
        Return New QueryFormatter With {.Inner = MyBase.GetRequestDispatchFormatter(operationDescription, endpoint), .Operation = operationDescription}
    End Function

    Private Class QueryFormatter
        Implements IDispatchMessageFormatter
        Public Inner As IDispatchMessageFormatter, Operation As OperationDescription

        Public Sub DeserializeRequest(message As Message, parameters() As Object) Implements IDispatchMessageFormatter.DeserializeRequest
            Inner.DeserializeRequest(message, parameters)
            Dim oGet As WebGetAttribute = Operation.Behaviors.Find(Of WebGetAttribute)(), oInvoke As WebInvokeAttribute = Operation.Behaviors.Find(Of WebInvokeAttribute)()
            Dim sTemplate As String = If(oGet IsNot Nothing, oGet.UriTemplate, If(oInvoke IsNot Nothing, oInvoke.UriTemplate, "")) & ""
            Dim query = HttpUtility.ParseQueryString(message.Headers.To.Query)
            Dim parts = Operation.Messages(0).Body.Parts
            For Each m As Match In Regex.Matches(sTemplate, "[?&]([^=&]+)=\{([^}]+)\}")
                For i As Integer = 0 To parts.Count - 1
                    If String.Equals(parts(i).Name, m.Groups(2).Value, StringComparison.OrdinalIgnoreCase) AndAlso query(m.Groups(1).Value) IsNot Nothing Then
                        parameters(i) = New QueryStringConverter().ConvertStringToValue(query(m.Groups(1).Value), parts(i).Type)
                    End If
                Next
            Next
        End Sub

        Public Function SerializeReply(messageVersion As MessageVersion, parameters() As Object, result As Object) As Message Implements IDispatchMessageFormatter.SerializeReply
            Return Inner.SerializeReply(messageVersion, parameters, result)
        End Function
    End Class

    ''' <summary>The configuration element that names the behaviour in web.config.</summary>
    Public Class Element
        Inherits BehaviorExtensionElement

        Public Overrides ReadOnly Property BehaviorType As Type = GetType(QueryWebHttpBehavior)

        Protected Overrides Function CreateBehavior() As Object
            Return New QueryWebHttpBehavior
        End Function
    End Class
End Class
