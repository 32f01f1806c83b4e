Public Class Site
    Inherits System.Web.UI.MasterPage

    ''' <summary>
    ''' The session key of the signed-in user's name, which the markup shows.
    ''' </summary>
    Public UserNameKey As String = OfficeWallUserNameKey

End Class
