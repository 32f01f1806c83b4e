''' <summary>
''' Signs a user in through the OM directory and keeps who they are in the session.
''' </summary>
Public Class Login
    Inherits System.Web.UI.Page

    Protected WithEvents txtUserName As TextBox
    Protected WithEvents txtPassword As TextBox
    Protected WithEvents btnLogin As Button
    Protected WithEvents lblMessage As Label

    Protected Sub btnLogin_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLogin.Click
        If String.IsNullOrEmpty(txtUserName.Text) OrElse String.IsNullOrEmpty(txtPassword.Text) Then
            lblMessage.Text = "Enter your user name and password."
            Return
        End If

        Dim user As OM.User = Nothing
        Dim accessToken As String = OM.LSPro.SignIn(txtUserName.Text, txtPassword.Text, user)
        If accessToken Is Nothing Then
            lblMessage.Text = "The user name or password is wrong."
            Return
        End If

        Session(OfficeWallUserNameKey) = user.Username
        Session(OfficeWallUserKey) = user.UserKey
        Session(OfficeWallSessionKey) = accessToken
        Session(OfficeWallDisplayNameKey) = user.DisplayName
        Session(OfficeWallIsAdminKey) = user.IsAdmin
        Response.Redirect(If(String.IsNullOrEmpty(Request("ReturnUrl")), "Login.aspx", Request("ReturnUrl")))
    End Sub

End Class
