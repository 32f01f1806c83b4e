' Maps UserFriend to the "UserFriend" table keyed by FriendID. Both user keys are required and
' capped at 30 characters, while the required friend display name allows 100.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Entity.ModelConfiguration
Imports System.Data.Entity

Public Class UserFriendMap
    Inherits EntityTypeConfiguration(Of UserFriend)

    Public Sub New()
        'Primary Key
        Me.HasKey(Function(f) f.FriendID)

        'Properties
        Me.Property(Function(f) f.UserKey).HasMaxLength(30).IsRequired()
        Me.Property(Function(f) f.FriendUserKey).HasMaxLength(30).IsRequired()
        Me.Property(Function(f) f.FriendDisplayName).HasMaxLength(100).IsRequired()

        Me.ToTable("UserFriend")
    End Sub

End Class
