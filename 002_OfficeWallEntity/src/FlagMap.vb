' Maps the Flag entity onto the Flag table, keyed by FlagID, with each flag tied by PostID to one
' Post and deleted along with it.
Imports System.Data.Entity.ModelConfiguration


Public Class FlagMap
	Inherits EntityTypeConfiguration(Of Flag)

#Region " Constructor "

       ''' <summary>
       ''' UserKey is capped at 30 characters.
       ''' </summary>
       Public Sub New()

           ' Map key
           HasKey(Function(f) f.FlagID)

           ' Properties
           [Property](Function(f) f.UserKey) _
               .HasMaxLength(30) _
               .IsRequired()

           ' Table & Column Mapping
           ToTable("Flag")

           ' Relationships
           HasRequired(Function(f) f.Post) _
               .WithMany(Function(p) p.Flags) _
               .HasForeignKey(Function(f) f.PostID) _
               .WillCascadeOnDelete(True)

       End Sub

#End Region
	
End Class
