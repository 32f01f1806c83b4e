' Maps ViewHistory to the "ViewHistory" table keyed by ViewHistoryID, requiring Username and
' UserKey and limiting each to 100 characters.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Entity.ModelConfiguration
Imports System.Data.Entity


Public Class ViewHistoryMap
    Inherits EntityTypeConfiguration(Of ViewHistory)

    Public Sub New()
        'Primary Key
        Me.HasKey(Function(v) v.ViewHistoryID)

        'Properties
        Me.Property(Function(v) v.Username).HasMaxLength(100).IsRequired()
        Me.Property(Function(v) v.UserKey).HasMaxLength(100).IsRequired()

        Me.ToTable("ViewHistory")
    End Sub

End Class
