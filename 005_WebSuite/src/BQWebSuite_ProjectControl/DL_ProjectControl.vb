Namespace BQWebSuite_ProjectControl
    Public Class DL_ProjectControl
    End Class
End Namespace
