' Represents a comment on a post, with its author, text, timestamps, parent post and likes. It
' persists itself through a comment service that is created lazily unless another implementation
' is injected first.
Imports System.Data.Entity

Public Class Comment

#Region "Persistent Properties"

    Public Property CommentID As Integer
    Public Property PostID As Integer
    Public Property UserKey As String
    Public Property Username As String
    Public Property DisplayName As String
    Public Property Message As String
    ''' <summary>
    ''' Both dates take the moment the object is constructed, so they stay at that time until set
    ''' explicitly.
    ''' </summary>
    Public Property CommentDate As DateTime = Now
    Public Property LastUpdatedDate As DateTime = Now

#End Region

#Region "Navigation Properties"

    Public Property Post As Post
    Public Property Likes As ICollection(Of PostLike)

#End Region

#Region "Services"

    Dim _CommentService As ICommentService
    Public Property Commentservice() As ICommentService
        Get
            If _CommentService Is Nothing Then
                _CommentService = New CommentService
            End If
            Return _CommentService
        End Get
        Set(value As ICommentService)
            _CommentService = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Passes the whole instance to the service and returns the service's success flag.
    ''' </summary>
    Public Function Save() As Boolean
        Return Commentservice.SaveComment(Me)
    End Function
#End Region

End Class
