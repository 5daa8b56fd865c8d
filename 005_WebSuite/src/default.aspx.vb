''' <summary>
''' The start page: the user name and password go to gf_DoPostLoginWork, which does the whole
''' log-in; a refusal is shown, and a signed-in user goes on to the page asked for (returnurl).
''' </summary>
Public Class LogIn
    Inherits System.Web.UI.Page

    Protected txtUserID As TextBox
    Protected txtPassword As TextBox
    Protected WithEvents btnLogIn As Button
    Protected lblMessage As Label

    Private Sub btnLogIn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLogIn.Click
        Dim ls_Message As String = gf_DoPostLoginWork(txtUserID.Text, txtPassword.Text, Request.UserHostName)
        If Session("ID") = Session.SessionID AndAlso Request.QueryString("returnurl") <> "" Then Response.Redirect(Request.QueryString("returnurl"))
        If ls_Message = "" And Session("ID") <> Session.SessionID Then ls_Message = "Access Denied: Not a Valid User ID or Password."
        lblMessage.Text = HttpUtility.HtmlEncode(ls_Message)
    End Sub

End Class
