' Maps Setting to the "Setting" table with SettingID as primary key, and makes Username and
' UserKey required columns of at most 100 characters.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Entity.ModelConfiguration
Imports System.Data.Entity


Public Class SettingMap
    Inherits EntityTypeConfiguration(Of Setting)

    Public Sub New()
        'Primary Key
        Me.HasKey(Function(s) s.SettingID)

        'Properties
        Me.Property(Function(s) s.Username).HasMaxLength(100).IsRequired()
        Me.Property(Function(s) s.UserKey).HasMaxLength(100).IsRequired()

        Me.ToTable("Setting")
    End Sub

End Class
