''' <summary>
''' Discards the session, then redirects the browser to the login page.
''' </summary>
Public Class Logout
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' 登出
        Session.Abandon()
        Response.Redirect("Login.aspx")

    End Sub

End Class
