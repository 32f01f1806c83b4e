' Maps the Comment entity onto the Comment table with Entity Framework: CommentID is the key, the
' text columns are required, and each comment has a required parent Post whose deletion cascades
' to its comments.
Imports System.Data.Entity.ModelConfiguration


Public Class CommentMap
    Inherits EntityTypeConfiguration(Of Comment)

#Region " Constructor "

    Public Sub New()

        ' Map key
        HasKey(Function(c) c.CommentID)

        ' Properties
        [Property](Function(c) c.Message) _
            .IsMaxLength() _
            .IsRequired()

        ' Username, UserKey and DisplayName are each capped at 100 characters and fail validation
        ' when null.
        [Property](Function(c) c.Username) _
            .HasMaxLength(100) _
            .IsRequired()

        [Property](Function(c) c.UserKey) _
            .HasMaxLength(100) _
            .IsRequired()

        [Property](Function(c) c.DisplayName) _
            .HasMaxLength(100) _
            .IsRequired()

        ' Table & Column Mapping
        ToTable("Comment")

        ' Relationships
        HasRequired(Function(c) c.Post) _
            .WithMany(Function(p) p.Comments) _
            .HasForeignKey(Function(c) c.PostID) _
            .WillCascadeOnDelete(True)

    End Sub

#End Region
    
End Class
