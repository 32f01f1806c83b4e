' Computes badge and post counts from Entity Framework queries, plus a pass-through for saving a
' post like. GetCount finds the user's view history by username, then adds GetNotificationCount
' and GetFavUserPostCount, both keyed by that history's UserKey. The friend-post counts share one
' rule: posts by the user's friends dated after LastViewFavUserPostDate. Each query method opens
' and disposes its own OfficeWallEntities context.
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports OM
Imports System.Web

Partial Public Class OfficeWallRepository
    Implements IOfficeWallRepository

    Public Function GetCount(ByVal username As String) As Integer Implements IOfficeWallRepository.GetCount
        Dim count As Long
        Using context As New OfficeWallEntities
            ' A username with no history row gives 0 without running the other counts.
            Dim history As ViewHistory = (From u In context.ViewHistorys Where u.Username = username).FirstOrDefault
            count = 0
            If Not history Is Nothing Then
                count = GetNotificationCount(history.UserKey)
                count = count + GetFavUserPostCount(history.UserKey)
            End If
            ' The sum is held in a Long, so CInt throws an overflow error if it exceeds the
            ' Integer range.
            Return CInt(count)
        End Using
    End Function

    Public Function GetPostCount(ByVal currentUserKey As String, ByVal lastPostID As Integer, Optional ByVal fUserKey As String = "", Optional ByVal postID As Integer = 0, Optional isRecentFavUserPost As Boolean = False) As Integer Implements IOfficeWallRepository.GetPostCount
        Dim count As Integer
        Using context As New OfficeWallEntities
            ' Each optional argument narrows q further. An empty fUserKey or a postID of 0 adds no
            ' filter. Only IDs below lastPostID count, so lastPostID 100 covers posts 1 to 99.
            Dim q = From p In context.Posts Where p.PostID < lastPostID
            If Not String.IsNullOrEmpty(fUserKey) Then
                q = From p In q Where p.UserKey = fUserKey
            End If

            If postID > 0 Then
                q = From p In q Where p.PostID = postID
            End If

            If isRecentFavUserPost Then
                Dim history = (From h In context.ViewHistorys Where h.UserKey = currentUserKey).FirstOrDefault
                If Not history Is Nothing Then
                    ' If there is no history row or the date can't be parsed, the friend filter is
                    ' skipped and the broader count stands.
                    If IsDate(history.LastViewFavUserPostDate) Then
                        Dim lastViewDate As Date = CDate(history.LastViewFavUserPostDate)
                        ' A year of 1900 or earlier becomes the current time, so only posts dated
                        ' after now would count.
                        If lastViewDate.Year <= 1900 Then
                            lastViewDate = Now
                        End If
                        q = (From p In q
                                Join f In context.UserFriends On p.UserKey Equals f.FriendUserKey
                                Where f.UserKey = currentUserKey And p.PostDate > lastViewDate
                                Select p)
                    End If
                End If
            End If

            count = (From p In q Select pid = p.PostID).Count()
        End Using
        Return count
    End Function

    Public Function GetFavUserPostCount(ByVal currentUserKey As String) As Integer Implements IOfficeWallRepository.GetFavUserPostCount
        Using context As New OfficeWallEntities
            ' Uses the same friend-post rule as GetPostCount, without the other filters, and
            ' returns 0 when there is no history or no parseable date.
            Dim q As IQueryable(Of Post) = context.Posts
            Dim history = (From h In context.ViewHistorys Where h.UserKey = currentUserKey).FirstOrDefault
            If Not history Is Nothing Then
                If IsDate(history.LastViewFavUserPostDate) Then
                    Dim lastViewDate As Date = CDate(history.LastViewFavUserPostDate)
                    If lastViewDate.Year <= 1900 Then
                        lastViewDate = Now
                    End If
                    Return (From p In q
                            Join f In context.UserFriends On p.UserKey Equals f.FriendUserKey
                            Where f.UserKey = currentUserKey And p.PostDate > lastViewDate
                            Select p.PostID).Count()
                End If
            End If
        End Using
        Return 0
    End Function

    Public Function CreatePostLike(ByVal postLike As PostLike) As Boolean Implements IOfficeWallRepository.CreatePostLike
        ' The result is whatever the like's own Save returns.
        Return postLike.Save
    End Function

End Class
