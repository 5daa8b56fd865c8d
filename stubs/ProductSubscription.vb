' Stand-in for the product subscription check of the licence library (namespace BQTimeLock2017Netx64).
' No subscription can be confirmed here: the validation always fails, with a message.
Namespace BQTimeLock2017Netx64
    Public Class BRINOMEXProductSubscription
        Public SetConnectionString As String
        Public SetCompanyName As String
        Public SetProductCode As String
        Public DisplayMessagePrompts As Boolean

        Public Function ValidateProductSubscription() As Boolean
            Return False
        End Function

        Public ReadOnly Property GetSubscriptionValidationMessage As String
            Get
                Return "The subscription for product " & SetProductCode & " could not be validated."
            End Get
        End Property
    End Class
End Namespace
