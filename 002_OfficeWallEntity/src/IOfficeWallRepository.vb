' Declares the data-access contract for posts, comments, flags, likes, friends, notifications,
' per-user and advanced settings, and view history. Most query methods return Object rather than a
' typed result, so callers must know the shape they get back. Every create, update, delete and
' save method returns Boolean. Several members are overloaded by argument type, so the type the
' caller passes decides which records are targeted.
Imports System.Dynamic

Public Interface IOfficeWallRepository
    ''' <summary>
    ''' totalRows is ByRef, so the implementation can write a count back besides the returned
    ''' Object. The optional filters default to "", 0 and False, because Nothing means zero or False
    ''' for Integer and Boolean, so an explicit 0 or False cannot be told apart from an omitted
    ''' argument.
    ''' </summary>
    Function GetAllPost(currentUserKey As String, userName As String, isAdmin As Boolean, pageIndex As Integer, pageSize As Integer, ByRef totalRows As Integer,
                               Optional fUserKey As String = "", Optional postID As Integer = Nothing, Optional isFavUserPost As Boolean = Nothing, Optional isFlagPost As Boolean = Nothing) As Object
    Function GetPost(postID As Integer, currentUserKey As String, isAdmin As Boolean) As Object
    Function GetAllComment(currentUserKey As String, isAdmin As Boolean) As Object
    Function GetLatestPosts(currentUserKey As String, isAdmin As Boolean) As Object

    Function GetLatestComments(currentUserKey As String, isAdmin As Boolean) As Object

    ''' <summary>
    ''' Counts posts with an ID below lastPostID; the optional filters mirror GetAllPost's, without
    ''' isFlagPost.
    ''' </summary>
    Function GetPostCount(currentUserKey As String, lastPostID As Integer,
                               Optional fUserKey As String = "", Optional postID As Integer = Nothing, Optional isFavUserPost As Boolean = Nothing) As Integer
    Function GetFavUserPostCount(currentUserKey As String) As Integer
    Function CreatePost(post As Post) As Boolean
    Function UpdatePost(post As Post) As Boolean
    Function FindPost(postID As Integer) As Post

    ''' <summary>
    ''' One overload takes an Integer ID and the other takes a Date; overload resolution on the
    ''' argument type decides which one runs.
    ''' </summary>
    Function DeletePost(postID As Integer) As Boolean
    Function DeletePost(dDate As Date) As Boolean
#Region "Comment"

    Function CreateComment(comment As Comment) As Boolean
    Function FindComment(commentID As Integer) As Comment
    Function GetComments(postID As Integer) As List(Of Comment)
    Function DeleteComment(commentID As Integer) As Boolean


#End Region

#Region "Flagged"
    Function CreateFlag(flag As Flag) As Boolean
    ''' <summary>
    ''' Flags are removed by post and user key, not by a flag ID.
    ''' </summary>
    Function DeleteFlag(postID As Integer, userKey As String) As Boolean
    Function GetFlagPostCount(currentUserKey As String) As Integer
    ''' <summary>
    ''' The second overload counts only posts below lastPostID, as GetPostCount does.
    ''' </summary>
    Function GetFlagPostCount(currentUserKey As String, lastPostID As Integer) As Integer

#End Region

#Region "Settings"

    Function GetSettings(sessionKey As String, userKey As String) As Object

    ''' <summary>
    ''' Settings are found by user key, unlike FindAdvancedSetting, which takes no key.
    ''' </summary>
    Function FindSetting(userKey As String) As Setting
    Function SaveSetting(setting As Setting) As Boolean

#End Region

#Region "View History"

    ''' <summary>
    ''' Takes a user key and name instead of an entity, so the implementation must build the record
    ''' itself.
    ''' </summary>
    Function SaveViewHistory(userKey As String, userName As String) As Boolean

#End Region

#Region "Fav User Post"

    Function SaveFavUserPostDate(userKey As String, userName As String) As Boolean

#End Region

#Region "Post Like"

    Function CreatePostLike(postLike As PostLike) As Boolean

    ''' <summary>
    ''' A like is located by post ID, comment ID and user key together, and the same three values
    ''' serve for lookup and deletion.
    ''' </summary>
    Function DeletePostLike(postID As Integer, commentID As Integer, userKey As String) As Boolean

    Function FindPostLike(postID As Integer, commentID As Integer, userKey As String) As PostLike

    Function GetPostLike(currentUserKey As String, postID As Integer, commentID As Integer) As Object

    Function GetLatestPostLike(currentUserKey As String) As Object

#End Region

#Region "User Friend"

    ''' <summary>
    ''' Keyed by user name, while the other friend members use user keys.
    ''' </summary>
    Function GetCount(username As String) As Integer

    Function CreateUserFriend(userFriend As UserFriend) As Boolean

    Function DeleteUserFriend(userKey As String, friendUserKey As String) As Boolean

    Function GetUserFriend(userKey As String) As Object

#End Region

#Region "Notification"
    Function CreateNotification(notification As Notification) As Boolean
    ''' <summary>
    ''' List overload of CreateNotification, mirroring the batch save in NotificationService.
    ''' </summary>
    Function CreateNotification(notifications As List(Of Notification)) As Boolean
    ''' <summary>
    ''' The Integer overload targets one notification by ID; the String overload, below, targets a
    ''' user key.
    ''' </summary>
    Function UpdateNotification(notificationID As Integer) As Boolean

    Function UpdateNotification(userKey As String) As Boolean
    Function DeleteNotification(userKey As String) As Boolean
    ''' <summary>
    ''' Deletion works either by user key or by a comment ID and like ID pair.
    ''' </summary>
    Function DeleteNotification(commentID As Integer, likeID As Integer) As Boolean

    Function GetNotification(userKey As String) As Object

    Function GetLatestNotification(userKey As String) As Object
    Function GetNotificationCount(userKey As String) As Integer
#End Region

#Region "AdvancedSetting"
    Function CreateAdvancedSetting(aSetting As AdvancedSetting) As Boolean

    Function FindAdvancedSetting() As AdvancedSetting

    Function GetAdvancedSetting() As Object

#End Region
End Interface
