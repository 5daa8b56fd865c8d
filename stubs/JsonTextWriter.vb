' Stand-in for Jayrock.Json's JsonTextWriter (the library is not served): the members the pages call,
' handed on to Newtonsoft.Json's JsonTextWriter.
Namespace Jayrock.Json
    Public Class JsonTextWriter
        Inherits Newtonsoft.Json.JsonTextWriter

        Public Sub New(writer As IO.TextWriter)
            MyBase.New(writer)
        End Sub

        Public Sub WriteMember(name As String)
            WritePropertyName(name)
        End Sub
    End Class
End Namespace
