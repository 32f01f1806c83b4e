Imports OfficeWall.Entity

Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        SqlCeDataProvider.SetDatabaseInitializer()
    End Sub

End Class
