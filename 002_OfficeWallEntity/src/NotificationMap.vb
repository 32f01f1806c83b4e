' Maps Notification onto its table, keyed by NotificationID; each row needs a Post and is deleted
' along with it.
Imports System.Data.Entity.ModelConfiguration


Public Class NotificationMap
    Inherits EntityTypeConfiguration(Of Notification)

#Region " Constructor "

    Public Sub New()

        ' Map key
        HasKey(Function(n) n.NotificationID)

        ' Properties
        [Property](Function(n) n.ToUserKey) _
            .HasMaxLength(30)

        ' Unlike ToUserKey, which may be null, UserKey must be present; both allow 30 characters.
        [Property](Function(n) n.UserKey) _
            .HasMaxLength(30) _
            .IsRequired()

        [Property](Function(n) n.DisplayName) _
            .HasMaxLength(100) _
            .IsRequired()

        ' Type holds at most one character and may be null.
        [Property](Function(n) n.Type) _
            .HasMaxLength(1)

        ' Table & Column Mapping
        ToTable("Notification")

        ' Relationships
        HasRequired(Function(n) n.Post) _
            .WithMany(Function(p) p.Notifications) _
            .HasForeignKey(Function(n) n.PostID) _
            .WillCascadeOnDelete(True)

    End Sub

#End Region
    
End Class
