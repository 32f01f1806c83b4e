Imports System.Data.Entity

''' <summary>
''' The wall's Entity Framework context; "OfficeWall" names its connection string.
''' </summary>
Public Class OfficeWallEntities
    Inherits DbContext

    Public Sub New()
        MyBase.New("OfficeWall")
    End Sub

    Public Property Posts As DbSet(Of Post)
    Public Property Comments As DbSet(Of Comment)
    Public Property PostLikes As DbSet(Of PostLike)
    Public Property Flags As DbSet(Of Flag)
    Public Property UserFriends As DbSet(Of UserFriend)
    Public Property Notifications As DbSet(Of Notification)
    Public Property Settings As DbSet(Of Setting)
    Public Property ViewHistorys As DbSet(Of ViewHistory)
    Public Property AdvancedSettings As DbSet(Of AdvancedSetting)

    Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
        modelBuilder.Configurations.Add(New PostMap)
        modelBuilder.Configurations.Add(New CommentMap)
        modelBuilder.Configurations.Add(New PostLikeMap)
        modelBuilder.Configurations.Add(New FlagMap)
        modelBuilder.Configurations.Add(New UserFriendMap)
        modelBuilder.Configurations.Add(New NotificationMap)
        modelBuilder.Configurations.Add(New SettingMap)
        modelBuilder.Configurations.Add(New ViewHistoryMap)
        modelBuilder.Entity(Of AdvancedSetting)().HasKey(Function(a) a.SettingID).ToTable("AdvancedSetting")
    End Sub

End Class
