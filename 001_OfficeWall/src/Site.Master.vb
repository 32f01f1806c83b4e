Public Class Site
    Inherits System.Web.UI.MasterPage

    ''' <summary>
    ''' Holds only a key name; this class never reads or writes it.
    ''' </summary>
    Public UserNameKey As String = "OfficeWallOMUserName".ToString

End Class
