''' <summary>
''' Message box for the page being served.
''' </summary>
Public NotInheritable Class Alert

    ''' <summary>
    ''' Shows pMessage in the site's modal alert (BRINOMEXShowModalAlert, as the pages call it),
    ''' or in the browser's alert box where the page lacks that script. pKey names the message, so
    ''' a second Show with the same key in one request adds nothing. The title falls back to the
    ''' page title; pSuccess and pPosition (TOP/MID) leave the plain box as it is.
    ''' </summary>
    Public Shared Sub Show(ByVal pMessage As String, Optional ByVal pKey As String = "", Optional ByVal pSuccess As Boolean = False, Optional ByVal pPosition As String = "", Optional ByVal pTitle As String = "")
        Dim lo_Page As Page = TryCast(HttpContext.Current.Handler, Page)
        If lo_Page Is Nothing Then Exit Sub
        If pTitle = "" AndAlso lo_Page.Header IsNot Nothing Then pTitle = lo_Page.Title
        Dim ls_Msg As String = BQJavaScriptGlobalLib.gf_JSText(pMessage)
        BQJavaScriptGlobalLib.gp_RegisterScript("Alert" & pKey, "if(window.BRINOMEXShowModalAlert)BRINOMEXShowModalAlert('" &
            BQJavaScriptGlobalLib.gf_JSText(pTitle) & "','" & ls_Msg & "');else alert('" & ls_Msg & "');")
    End Sub

End Class
