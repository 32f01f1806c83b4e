' Carries one like, tied to a post and optionally a comment, and saves itself through an
' IPostLikeService that is built on first read unless a service was assigned earlier.
Imports OM.Service
Imports OM.DAL

Public Class PostLike
    Public Property LikeID As Integer

    Public Property PostID As Integer

    Public Property CommentID As Integer? = Nothing

    Public Property UserKey As String

    Public Property Username As String

    Public Property DisplayName As String

    Public Property LikeDate As DateTime = Now

    Public Property Post As Post
    Public Property Comment As Comment

    Private _PostLikeService As IPostLikeService
    Public Property PostLikeService As IPostLikeService
        Get
            ' An assigned service is kept; assigning Nothing makes the next read build a new
            ' PostLikeService.
            If _PostLikeService Is Nothing Then
                _PostLikeService = New PostLikeService
            End If

            Return _PostLikeService
        End Get
        Set(ByVal Value As IPostLikeService)
            _PostLikeService = Value
        End Set
    End Property

    Public Function Save() As Boolean
        Return Me.PostLikeService.SavePostLike(Me)
    End Function
End Class
