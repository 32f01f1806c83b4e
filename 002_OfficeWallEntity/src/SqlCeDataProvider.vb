' Points Entity Framework at SQL Server Compact 4.0 and chooses the OfficeWallEntities initializer
' by whether App_Data\OfficeWall.sdf exists. SetDatabaseInitializer must run before the first
' context is used, because Entity Framework applies an initializer when a context type is first
' initialized. It reads HttpContext.Current, so it must be called during a request.
Imports System.Data.Common
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Data.Objects
Imports System.Data.SqlClient
Imports System.IO

Imports OM.LSPro

Imports System.Web
Imports System.Web.Hosting

Public Class SqlCeDataProvider
    Public Shared Sub SetDatabaseInitializer()

        Dim sSdfPath As String = IO.Path.Combine(HttpContext.Current.Server.MapPath("~"), "App_Data\OfficeWall.sdf")


        Database.DefaultConnectionFactory = New System.Data.Entity.Infrastructure.SqlCeConnectionFactory("System.Data.SqlServerCe.4.0")

        ' If the file is missing, AfterCreateDatabaseIfNotExists is registered; otherwise the
        ' table-creating initializer below runs against the existing file.
        If IO.File.Exists(sSdfPath) = False Then
            Dim initializer As New AfterCreateDatabaseIfNotExists(Of OfficeWallEntities)()
            Database.SetInitializer(Of OfficeWallEntities)(initializer)
        Else
            Dim initializer As New SQLServerCeCreateTablesIfNotExist(Of OfficeWallEntities)()
            Database.SetInitializer(Of OfficeWallEntities)(initializer)
        End If



    End Sub
End Class

''' <summary>
''' Does not check whether the database exists; it passes the context straight to
''' SqlManager.ExecuteSqlChanges.
''' </summary>
Public Class SQLServerCeCreateTablesIfNotExist(Of TContext As DbContext)
    Implements IDatabaseInitializer(Of TContext)
    Public Sub InitializeDatabase(context As TContext) Implements IDatabaseInitializer(Of TContext).InitializeDatabase


        SqlManager.ExecuteSqlChanges(context)
    End Sub
End Class
