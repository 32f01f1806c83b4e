Imports OfficeWall.Entity

''' <summary>
''' Base of the wall's pages: one repository per page, and the notifications that a post, a
''' comment or a like sends. It checks no session itself.
''' </summary>
Public Class OfficeWallWebPage
    Inherits System.Web.UI.Page

    Private _repository As IOfficeWallRepository

    Protected ReadOnly Property OfficeWallRepository As IOfficeWallRepository
        Get
            If _repository Is Nothing Then
                _repository = New Entity.OfficeWallRepository
            End If
            Return _repository
        End Get
    End Property

    ''' <summary>
    ''' isAll notifies every directory user but the sender; otherwise only toUserKey, unless it is
    ''' empty or the sender's own key.
    ''' </summary>
    Protected Sub SaveNotification(postID As Integer, commentID As Integer, likeID As Integer, isAll As Boolean, toUserKey As String)
        Dim senderKey As String = Convert.ToString(Session(OfficeWallUserKey))
        Dim newNotification = Function(userKey As String) New Notification With {
            .PostID = postID, .CommentID = commentID, .LikeID = likeID, .ToUserKey = userKey,
            .UserKey = senderKey, .DisplayName = Convert.ToString(Session(OfficeWallDisplayNameKey))}

        If isAll Then
            OfficeWallRepository.CreateNotification((From u In OM.LSPro.GetAllUsers(Convert.ToString(Session(OfficeWallSessionKey)))
                                                     Where u.UserKey <> senderKey
                                                     Select newNotification(u.UserKey)).ToList())
        ElseIf Not String.IsNullOrEmpty(toUserKey) AndAlso toUserKey <> senderKey Then
            OfficeWallRepository.CreateNotification(newNotification(toUserKey))
        End If
    End Sub

End Class
