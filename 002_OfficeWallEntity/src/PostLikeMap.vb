' Maps PostLike onto its table, keyed by LikeID, tying each like to a required Post and an
' optional Comment.
Imports System.Data.Entity.ModelConfiguration


Public Class PostLikeMap
    Inherits EntityTypeConfiguration(Of PostLike)

#Region " Constructor "

    Public Sub New()

        ' Map key
        HasKey(Function(c) c.LikeID)

        ' Properties
        [Property](Function(c) c.UserKey) _
            .HasMaxLength(30) _
            .IsRequired()

        [Property](Function(c) c.Username) _
            .HasMaxLength(100) _
            .IsRequired()

        [Property](Function(c) c.DisplayName) _
            .HasMaxLength(100) _
            .IsRequired()

        ' Table & Column Mapping
        ToTable("PostLike")

        ' Relationships
        HasRequired(Function(c) c.Post) _
            .WithMany(Function(p) p.Likes) _
            .HasForeignKey(Function(c) c.PostID) _
            .WillCascadeOnDelete(False)

        ' No foreign key property is named here, so EF conventions choose the column; cascade is
        ' off on both links, so a post or comment that still has likes can't be deleted until
        ' those likes are removed.
        HasOptional(Function(c) c.Comment) _
            .WithMany(Function(cm) cm.Likes) _
            .WillCascadeOnDelete(False)


    End Sub

#End Region
    
End Class
