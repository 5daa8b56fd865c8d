''' <summary>
''' Base of the site's pages: the client scripts they share. The postback field names
''' (postEventSourceID, postEventArgumentID) come from Page itself.
''' </summary>
Public Class BasePage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The grids' sort direction, kept in the page's ViewState, so each page keeps its own across
    ''' post-backs.
    ''' </summary>
    Protected Property fp_toggle As Boolean
        Get
            Return CBool(ViewState("fp_toggle"))
        End Get
        Set(ByVal value As Boolean)
            ViewState("fp_toggle") = value
        End Set
    End Property

    ''' <summary>
    ''' Covers the page with pMessage when pControl is clicked, or changed where pOnChange is set
    ''' (lists and boxes that post back on change), until the postback brings the page again.
    ''' </summary>
    Protected Sub LockScreenAfterClick(ByVal pControl As WebControl, ByVal pMessage As String, ByVal pOnChange As Boolean)
        If pControl Is Nothing Then Exit Sub
        gp_RegisterLockScreen()
        Dim ls_Event As String = If(pOnChange, "onchange", "onclick")
        pControl.Attributes(ls_Event) = "LockScreen('" & BQJavaScriptGlobalLib.gf_JSText(pMessage) & "');" & pControl.Attributes(ls_Event)
    End Sub

    ''' <summary>
    ''' Covers the page while a PDF is made: a click on any element whose id or title names PDF
    ''' (the report viewer's export) locks the screen.
    ''' </summary>
    Protected Sub LockScreenAfterReportViewerPDFClick()
        gp_RegisterLockScreen()
        ClientScript.RegisterStartupScript(GetType(BasePage), "LockScreenPDF", "document.addEventListener('click',function(e){var t=e.target;if(t&&/pdf/i.test((t.id||'')+(t.title||'')))LockScreen('Processing PDF request ...');});", True)
    End Sub

    ''' <summary>Asks the user; see BQJavaScriptGlobalLib.Confirm.</summary>
    Protected Sub Confirm(ByVal pMessage As String, ByVal pHiddenField As String, Optional ByVal pTitle As String = "", Optional ByVal pOkText As String = "Ok", Optional ByVal pCancelText As String = "Cancel", Optional ByVal pOption As String = "false")
        BQJavaScriptGlobalLib.Confirm(pMessage, pHiddenField, pTitle, pOkText, pCancelText, pOption)
    End Sub

    ''' <summary>
    ''' Asks the user (pMessage already encoded for a script string) and runs pActionScript on OK.
    ''' </summary>
    Protected Sub ConfirmWithactionScript(ByVal pMessage As String, ByVal pActionScript As String)
        ClientScript.RegisterStartupScript(GetType(BasePage), "ConfirmAction", "if(confirm('" & BQJavaScriptGlobalLib.gf_JSText(pMessage) & "')){" & pActionScript & ";}", True)
    End Sub

    ''' <summary>Shows or hides a control; see mdlWebUI.SetVisibilityCssStyle.</summary>
    Protected Sub fp_SetVisibilityCssStyle(ByVal pObjControl As Object, ByVal pDisplay As Boolean, Optional ByVal pButton As Boolean = False)
        SetVisibilityCssStyle(pObjControl, pDisplay, pButton)
    End Sub

    Private Sub gp_RegisterLockScreen()
        ClientScript.RegisterClientScriptBlock(GetType(BasePage), "LockScreen", "function LockScreen(m){var d=document.getElementById('divLockScreen');if(!d){d=document.createElement('div');d.id='divLockScreen';" &
            "d.style.cssText='position:fixed;left:0;top:0;width:100%;height:100%;z-index:10000;background:rgba(255,255,255,.7);text-align:center;padding-top:20%;font-weight:bold';document.body.appendChild(d);}d.innerHTML=m;}", True)
    End Sub

End Class
