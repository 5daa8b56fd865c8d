''' <summary>
''' The start page: the user name and password go to gf_DoPostLoginWork, which does the whole
''' log-in; its message is shown, and a signed-in user goes on to the page asked for.
''' </summary>
Public Class LogIn
    Inherits System.Web.UI.Page

    Protected txtUserID As TextBox
    Protected txtPassword As TextBox
    Protected WithEvents btnLogIn As Button
    Protected lblMessage As Label

    Private Sub btnLogIn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLogIn.Click
        lblMessage.Text = HttpUtility.HtmlEncode(gf_DoPostLoginWork(txtUserID.Text, txtPassword.Text, Request.UserHostName))
    End Sub

End Class
