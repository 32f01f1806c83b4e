' Holds the database-side code for the office wall data layer: reading the single advanced-setting
' row, and bringing an existing database schema up to date with a fixed list of SQL changes.
' GetSqlChanges builds the changes in execution order. ExecuteSqlChanges walks that list against a
' caller-supplied DbContext and asks CheckTable or CheckColumn first, so adds and creates only run
' when the object is absent. Rerunning is therefore harmless for those kinds of change.
Imports System.Data.Entity
Imports OM

Partial Public Class OfficeWallRepository
    Implements IOfficeWallRepository

    Public Function GetAdvancedSetting() As Object Implements IOfficeWallRepository.GetAdvancedSetting
        ' The Using block disposes the context on return, but FirstOrDefault has already run the
        ' query, so the result is fully materialized before disposal.
        Using context As New OfficeWallEntities
            ' Projects into an anonymous type, so callers receive it as Object and must use late
            ' binding or reflection to read SettingID and PostDeletePeriod.
            Dim query = From a In context.AdvancedSettings
            Select New With {.SettingID = a.SettingID,
                             .PostDeletePeriod = a.PostDeletePeriod}
            ' With no rows in AdvancedSettings this returns Nothing; with several rows it returns
            ' whichever one the database yields first, since no ordering is applied.
            Return query.FirstOrDefault
        End Using
    End Function

End Class

''' <summary>
''' Adds no members, so it initializes exactly like Entity Framework's CreateDatabaseIfNotExists for
''' OfficeWallEntities.
''' </summary>
Public Class AfterCreateDatabaseIfNotExists(Of TContext As DbContext)
    Inherits CreateDatabaseIfNotExists(Of OfficeWallEntities)

End Class

'This class is created for creating2 new database tables, views and SPs. The preference is use to add SPs and views. Other wise it is not recommended to update tables.
Public Class SqlManager

    ''' <summary>
    ''' The list order is the execution order. PostLike references Post and Comment, and Flag and
    ''' Notification reference Post, so those tables must exist before these entries run.
    ''' </summary>
    Public Shared Function GetSqlChanges() As List(Of NewSqlChanges)
        Dim sqlChanges As New List(Of NewSqlChanges)
        ' As an Other change, this runs on every call with no existence check. Changing Title to
        ' the same nvarchar(100) again is repeatable, which is what lets it run each time.
        sqlChanges.Add(New NewSqlChanges With {
                           .TableName = "Post",
                           .ColumnName = "Title",
                           .Sql = "ALTER TABLE Post ALTER COLUMN [Title] nvarchar(100) ",
                           .SqlType = SQLType.Other
                       })

        ' For AddColumn entries the ColumnName must match the column in the Sql text, because
        ' CheckColumn tests that name to decide whether to skip.
        sqlChanges.Add(New NewSqlChanges With {
                   .TableName = "Post",
                   .ColumnName = "FileName",
                   .Sql = "ALTER TABLE Post add FileName nvarchar(50) null",
                   .SqlType = SQLType.AddColumn
               })

        sqlChanges.Add(New NewSqlChanges With {
                   .TableName = "Post",
                   .ColumnName = "ImageWidth",
                   .Sql = "ALTER TABLE Post add ImageWidth int null",
                   .SqlType = SQLType.AddColumn
               })

        sqlChanges.Add(New NewSqlChanges With {
                   .TableName = "Post",
                   .ColumnName = "ImageHeight",
                   .Sql = "ALTER TABLE Post add ImageHeight int null",
                   .SqlType = SQLType.AddColumn
               })

        sqlChanges.Add(New NewSqlChanges With {
                           .TableName = "ViewHistory",
                           .ColumnName = "LastViewFavUserPostDate",
                           .Sql = "ALTER TABLE ViewHistory add LastViewFavUserPostDate datetime null",
                           .SqlType = SQLType.AddColumn
                       })

        ' For CreateTable entries only TableName is checked. A table that exists with a different
        ' shape is left untouched.
        Dim sqlCreateTable As String = "CREATE TABLE [PostLike] ( [LikeID] int IDENTITY(1, 1) NOT NULL, [PostID] int NOT NULL, [CommentID] int NULL, [UserKey] nvarchar(30) NOT NULL, [Username] nvarchar(100) NULL, [DisplayName] nvarchar(100) NULL, [LikeDate] datetime NULL, CONSTRAINT [PostLike_PostID_fk] FOREIGN KEY ([PostID])  REFERENCES [Post]([PostID])  ON UPDATE NO ACTION ON DELETE NO ACTION, CONSTRAINT [PostLike_CommentID_fk] FOREIGN KEY ([CommentID])  REFERENCES [Comment]([CommentID])  ON UPDATE NO ACTION ON DELETE NO ACTION) "
        sqlChanges.Add(New NewSqlChanges With {
                           .TableName = "PostLike",
                           .Sql = sqlCreateTable,
                           .SqlType = SQLType.CreateTable
                       })

        sqlCreateTable = "CREATE TABLE [Flag] ( [FlagID] int IDENTITY(1, 1) NOT NULL, [PostID] int NOT NULL, [UserKey] nvarchar(30) NOT NULL, CONSTRAINT [Flag_fk] FOREIGN KEY ([PostID])  REFERENCES [Post]([PostID])  ON UPDATE NO ACTION ON DELETE CASCADE) "
        sqlChanges.Add(New NewSqlChanges With {
                           .TableName = "Flag",
                           .Sql = sqlCreateTable,
                           .SqlType = SQLType.CreateTable
                       })

        sqlCreateTable = "CREATE TABLE [UserFriend] ( [FriendID] int IDENTITY(1, 1) NOT NULL, [UserKey] nvarchar(30) NOT NULL, [FriendUserKey] nvarchar(30) NOT NULL, [FriendDisplayName] nvarchar(100) NULL) "
        sqlChanges.Add(New NewSqlChanges With {
                           .TableName = "UserFriend",
                           .Sql = sqlCreateTable,
                           .SqlType = SQLType.CreateTable
                       })

        sqlCreateTable = "CREATE TABLE [Notification] ( [NotificationID] int IDENTITY(1, 1) NOT NULL, [PostID] int NOT NULL, [CommentID] int NULL, [LikeID] int NULL, [ToUserKey] nvarchar(30) NULL, [UserKey] nvarchar(30) NOT NULL, [DisplayName] nvarchar(100) NULL, [NotificationDate] datetime NULL, [IsViewed] bit NULL, [IsRead] bit NULL, [Type] nvarchar(1) NULL, CONSTRAINT [Notification_fk] FOREIGN KEY ([PostID])  REFERENCES [Post]([PostID])  ON UPDATE NO ACTION ON DELETE CASCADE) "
        sqlChanges.Add(New NewSqlChanges With {
                           .TableName = "Notification",
                           .Sql = sqlCreateTable,
                           .SqlType = SQLType.CreateTable
                       })

        sqlCreateTable = "CREATE TABLE [AdvancedSetting] ( [SettingID] int IDENTITY(1, 1) NOT NULL, [PostDeletePeriod] int NULL) "
        sqlChanges.Add(New NewSqlChanges With {
                           .TableName = "AdvancedSetting",
                           .Sql = sqlCreateTable,
                           .SqlType = SQLType.CreateTable
                       })

        Return sqlChanges
    End Function

    ''' <summary>
    ''' Returns True when any table or view of that name exists in any schema. The name is passed as
    ''' a query parameter rather than spliced into the text.
    ''' </summary>
    Private Shared Function CheckTable(ByVal context As DbContext, ByVal tableName As String) As Boolean
        Dim sql As String = "SELECT Count(*) from INFORMATION_SCHEMA.tables WHERE table_name = {0}"
        ' COUNT(*) always yields exactly one row, so FirstOrDefault just unwraps it, for example 0
        ' becomes False and 1 becomes True.
        Dim tblExist As Integer = context.Database.SqlQuery(Of Integer)(sql, tableName).FirstOrDefault
        Return If(tblExist = 0, False, True)
    End Function

    ''' <summary>
    ''' Same pattern as CheckTable, matching both table and column name.
    ''' </summary>
    Private Shared Function CheckColumn(ByVal context As DbContext, ByVal tableName As String, ByVal columnName As String) As Boolean
        Dim sql As String = "SELECT Count(*) from INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = {0} and COLUMN_NAME = {1}"
        Dim tblExist As Integer = context.Database.SqlQuery(Of Integer)(sql, tableName, columnName).FirstOrDefault
        Return If(tblExist = 0, False, True)
    End Function
    ''' <summary>
    ''' Each command is sent separately. If one throws, the loop stops there: earlier changes stay
    ''' applied and later ones are skipped until the next run.
    ''' </summary>
    Public Shared Sub ExecuteSqlChanges(ByVal context As DbContext)
        Dim sqlChanges As List(Of NewSqlChanges) = GetSqlChanges()
        Dim columnName As String = String.Empty
        Dim tableName As String = String.Empty

        For Each sc In sqlChanges
            Select Case sc.SqlType
                Case SQLType.AddColumn
                    If Not CheckColumn(context, sc.TableName, sc.ColumnName) Then
                        context.Database.ExecuteSqlCommand(sc.Sql)
                    End If
                Case SQLType.CreateTable
                    If Not CheckTable(context, sc.TableName) Then
                        context.Database.ExecuteSqlCommand(sc.Sql)
                    End If
                ' SqlType values not listed in these cases are silently ignored.
                Case SQLType.Other
                    context.Database.ExecuteSqlCommand(sc.Sql)
            End Select

        Next

    End Sub

End Class

''' <summary>
''' One schema change as a plain data record. ExecuteSqlChanges reads TableName, ColumnName, Sql and
''' SqlType from it, and ColumnName only matters for AddColumn.
''' </summary>
Public Class NewSqlChanges
    Public TableName As String
    Public ColumnName As String
    Public Sql As String
    Public Version As Integer
    Public SqlType As SQLType
End Class
