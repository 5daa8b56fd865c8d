Namespace BQWS_Payments
    Public Class DL_Payment_Variables
    End Class
End Namespace
