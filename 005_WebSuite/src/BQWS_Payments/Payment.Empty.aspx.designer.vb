Option Strict On
Option Explicit On


Namespace BQWS_Payments
Partial Public Class Payment

End Class
End Namespace
