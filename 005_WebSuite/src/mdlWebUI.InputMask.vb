Partial Public Module mdlWebUI

    ''' <summary>
    ''' The input mask of a field (CustomLabel.cFieldMask of pTableName/pFieldName) when it is one
    ''' the mask attributes can carry, made of 9 ? &amp; and the literals ( ) - . : only; "" otherwise.
    ''' </summary>
    Public Function gf_chkMask(ByVal pTableName As String, ByVal pFieldName As String) As String
        Dim ls_Mask As String = gf_GetSingleCustomLabelSetting(pTableName, pFieldName, "cFieldMask", "").Trim
        Return If(Regex.IsMatch(ls_Mask, "^[9?&().:-]+$"), ls_Mask, "")
    End Function

End Module
