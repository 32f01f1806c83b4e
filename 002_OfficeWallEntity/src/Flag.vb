''' <summary>
''' Records that the user identified by UserKey flagged a post, and saves itself by passing itself
''' to a flag service. That service is built on first access unless a different implementation was
''' assigned first.
''' </summary>
Public Class Flag

#Region "Persistent Properties"

    Public Property FlagID As Integer
    Public Property PostID As Integer
    Public Property UserKey As String

#End Region

#Region "Navigation Properties"

    Public Property Post As Post

#End Region

#Region "Services"

    Dim _FlagService As IFlagService

    Public Property FlagService() As IFlagService
        Get
            If _FlagService Is Nothing Then
                _FlagService = New FlagService
            End If
            Return _FlagService
        End Get
        Set(ByVal value As IFlagService)
            _FlagService = value
        End Set
    End Property

#End Region

#Region "Methods"

    Public Function Save() As Boolean
        Return Me.FlagService.SaveFlag(Me)
    End Function

#End Region

End Class
