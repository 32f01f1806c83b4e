' Provides the data access for likes, flags, follows and notifications. Each query method opens
' its own OfficeWallEntities context and fully evaluates its result (ToArray or Count) before the
' context is disposed. Create methods hand the entity to its own Save or SaveAll call, and delete
' methods remove the first matching row.
Imports OfficeWall.Entity.Extensions

Partial Public Class OfficeWallRepository
    Implements IOfficeWallRepository

#Region " Post Like "

#Region " Method "

    Function GetLatestPostLike(currentUserKey As String) As Object Implements IOfficeWallRepository.GetLatestPostLike
        Using db As New OfficeWallEntities
            Dim ViewDate = db.ViewHistorys.Where(Function(h) h.UserKey = currentUserKey).Select(Function(h) h.LastViewDate).FirstOrDefault()
            ' With no view history, FirstOrDefault yields the default DateTime (year 1), so the
            ' cutoff is raised to 1900 and every like qualifies.
            If ViewDate.Year <= 1900 Then ViewDate = Convert.ToDateTime("01/01/1900")

            ' Moves the cutoff back one minute, so a view at 10:30 also returns likes made after
            ' 10:29.
            ViewDate = DateAdd(DateInterval.Minute, -1, ViewDate)

            ' Leaves out the user's own likes and puts the highest LikeID first; the anonymous
            ' result is why the return type is Object.
            Return db.PostLikes.Where(Function(l) l.LikeDate > ViewDate And l.UserKey <> currentUserKey).Select(Function(l) New With {.LikeID = l.LikeID, .PostID = l.PostID, .CommentID = l.CommentID, .UserKey = l.UserKey, .DisplayName = l.DisplayName}).OrderByDescending(Function(l) l.LikeID).ToArray()
        End Using
    End Function

#End Region

#End Region

#Region " Flag "
    Function CreateFlag(flag As Flag) As Boolean Implements IOfficeWallRepository.CreateFlag
        Return flag.Save()
    End Function

    Function DeleteFlag(postID As Integer, userKey As String) As Boolean Implements IOfficeWallRepository.DeleteFlag
        Dim success As Boolean
        Dim flag As Flag

        Using db As New OfficeWallEntities
            flag = db.Flags.FirstOrDefault(Function(p) p.PostID = postID And p.UserKey = userKey)
            If flag IsNot Nothing Then db.Flags.Remove(flag)

            ' SaveChanges returns the count of affected rows, so when no matching flag exists
            ' nothing is removed and the result is False.
            success = db.SaveChanges() <> 0
        End Using

        Return success
    End Function

#End Region

#Region " FlagPost "
    Function GetFlagPostCount(currentUserKey As String) As Integer Implements IOfficeWallRepository.GetFlagPostCount
        Using db As New OfficeWallEntities
            ' Counts join rows, so a post with several flags from this user is counted once per
            ' flag.
            Return (From p In db.Posts Join f In db.Flags On p.PostID Equals f.PostID Where f.UserKey = currentUserKey Select p.PostID).Count()
        End Using
    End Function

    Function GetFlagPostCount(currentUserKey As String, lastPostID As Integer) As Integer Implements IOfficeWallRepository.GetFlagPostCount
        Using db As New OfficeWallEntities
            ' Counts only posts below lastPostID; for example, 100 counts flagged posts with IDs
            ' up to 99.
            Return (From p In db.Posts Join f In db.Flags On p.PostID Equals f.PostID Where f.UserKey = currentUserKey And p.PostID < lastPostID Select p.PostID).Count()
        End Using
    End Function
#End Region

#Region " Follow "

    Function CreateUserFriend(userFriend As UserFriend) As Boolean Implements IOfficeWallRepository.CreateUserFriend
        Return userFriend.Save()
    End Function

    Function DeleteUserFriend(userKey As String, friendUserKey As String) As Boolean Implements IOfficeWallRepository.DeleteUserFriend
        Dim success As Boolean
        Dim [friend] As UserFriend

        Using db As New OfficeWallEntities
            [friend] = db.UserFriends.FirstOrDefault(Function(f) f.UserKey = userKey And f.FriendUserKey = friendUserKey)
            If [friend] IsNot Nothing Then db.UserFriends.Remove([friend])

            ' Returns False when no follow row matched, because nothing was removed.
            success = db.SaveChanges() <> 0
        End Using

        Return success
    End Function

    Public Function GetUserFriend(userKey As String) As Object Implements IOfficeWallRepository.GetUserFriend
        Using db As New OfficeWallEntities
            ' Returns followed users ordered by display name, not by when they were followed.
            Return (From f In db.UserFriends Where f.UserKey = userKey Select New With {.FriendUserKey = f.FriendUserKey, .FriendDisplayName = f.FriendDisplayName}).OrderBy(Function(f) f.FriendDisplayName).ToArray()
        End Using
    End Function

#End Region

#Region " Notification "

    Public Function CreateNotification(notification As Notification) As Boolean Implements IOfficeWallRepository.CreateNotification
        Return notification.Save()
    End Function

    Public Function CreateNotification(notifications As List(Of Notification)) As Boolean Implements IOfficeWallRepository.CreateNotification
        ' The whole list goes to SaveAll on a new Notification instance, and its result is
        ' returned unchanged.
        Return New Notification().SaveAll(notifications)
    End Function

#End Region

End Class
