''' <summary>
''' Client scripts that server code hands to the page being served (HttpContext.Current.Handler),
''' so modules and pages alike can ask the user something.
''' </summary>
Public NotInheritable Class BQJavaScriptGlobalLib

    ''' <summary>
    ''' Text for a single-quoted script string: quotes and line breaks are escaped, backslashes are
    ''' left alone, since callers pass "\n" or text already encoded with JavaScriptStringEncode.
    ''' </summary>
    Public Shared Function gf_JSText(ByVal pText As String) As String
        Return (pText & "").Replace("'", "\'").Replace(vbCrLf, "\n").Replace(vbCr, "\n").Replace(vbLf, "\n").Replace("</", "<\/")
    End Function

    ''' <summary>
    ''' Asks the question when the page loads and posts the page back with the answer, "1" for OK
    ''' and "0" for Cancel, in the form field pHiddenField (added when the form lacks it). The
    ''' plain confirm box shows neither title nor button texts; pOption ("false" at every call)
    ''' has nothing to change in it.
    ''' </summary>
    Public Shared Sub Confirm(ByVal pMessage As String, ByVal pHiddenField As String, Optional ByVal pTitle As String = "", Optional ByVal pOkText As String = "Ok", Optional ByVal pCancelText As String = "Cancel", Optional ByVal pOption As String = "false")
        Dim ls_Field As String = gf_JSText(pHiddenField)
        gp_RegisterScript("Confirm" & pHiddenField, "var f=document.forms[0],h=document.getElementById('" & ls_Field & "')||f.elements['" & ls_Field & "'];" &
            "if(!h){h=document.createElement('input');h.type='hidden';h.name=h.id='" & ls_Field & "';f.appendChild(h);}" &
            "h.value=confirm('" & gf_JSText(pMessage) & "')?'1':'0';f.submit();")
    End Sub

    ''' <summary>
    ''' Registers pScript to run once the page has loaded; a request without a page gets nothing.
    ''' </summary>
    Friend Shared Sub gp_RegisterScript(ByVal pKey As String, ByVal pScript As String)
        Dim lo_Page As Page = TryCast(HttpContext.Current.Handler, Page)
        If lo_Page IsNot Nothing Then
            lo_Page.ClientScript.RegisterStartupScript(GetType(BQJavaScriptGlobalLib), pKey, pScript, True)
        End If
    End Sub

End Class
