''' <summary>
''' Returns True for Nothing, empty or whitespace-only text; IsNullOrWhiteSpace alone already covers
''' all three.
''' </summary>
Module mdlGlobalExtensions
    Function IsEmptyOrNullOrWhiteSpace(ByVal pString As String) As Boolean
        If String.IsNullOrEmpty(pString) OrElse String.IsNullOrWhiteSpace(pString) Then
            Return True
        Else
            Return False
        End If
    End Function

End Module
