' Maps the Post entity onto the Post table, keyed by PostID, and sets lengths and required flags
' for its columns; its Comments, Flags, Notifications and Likes collections are configured from
' the child maps, not here.
Imports System.Data.Entity.ModelConfiguration


Public Class PostMap
	Inherits EntityTypeConfiguration(Of Post)

#Region " Constructor "

	Public Sub New()

           ' Map key
           HasKey(Function(p) p.PostID)

           ' Properties
           [Property](Function(p) p.Message) _
               .IsMaxLength() _
               .IsRequired()

           [Property](Function(p) p.Username) _
               .HasMaxLength(100) _
               .IsRequired()

           [Property](Function(p) p.UserKey) _
               .HasMaxLength(100) _
               .IsRequired()

           [Property](Function(p) p.DisplayName) _
               .HasMaxLength(100) _
               .IsRequired()

           ' Title and FileName are optional, capped at 100 and 50 characters.
           [Property](Function(p) p.Title) _
               .HasMaxLength(100)

           [Property](Function(p) p.FileName) _
               .HasMaxLength(50)

           ' Table & Column Mapping
           ToTable("Post")

       End Sub

#End Region
       
   End Class
