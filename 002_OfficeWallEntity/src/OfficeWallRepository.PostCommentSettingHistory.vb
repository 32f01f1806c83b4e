' Data access for wall posts, comments, per-user settings and view history, in one part of a
' repository class split across files. Each read opens its own OfficeWallEntities context and
' disposes it before returning. Creates and updates call the entity's own Save method instead of
' using a context here. Deletes load the target and the PostLike rows that reference it into one
' context, remove the likes before the parent, and report whether SaveChanges changed any rows.
Imports System.Data.Entity
Imports OM

Partial Public Class OfficeWallRepository
    Implements IOfficeWallRepository

#Region " Post "

    Public Function CreatePost(post As Post) As Boolean Implements IOfficeWallRepository.CreatePost
        Return post.Save()
    End Function

    Public Function UpdatePost(post As Post) As Boolean Implements IOfficeWallRepository.UpdatePost
        Return post.Save()
    End Function

    ''' <summary>
    ''' SingleOrDefault returns Nothing when no post matches and throws if more than one row shares
    ''' the ID.
    ''' </summary>
    Public Function FindPost(postID As Integer) As Post Implements IOfficeWallRepository.FindPost
        Using db As New OfficeWallEntities
            Dim dbSet As DbSet(Of Post) = db.Posts
            Return (From p In dbSet Where p.PostID = postID).SingleOrDefault
        End Using
    End Function

    ''' <summary>
    ''' The likes and the post are removed in one context, so a single SaveChanges commits both. The
    ''' result is False only when nothing was removed: an ID of 5 with 2 likes changes 3 rows and
    ''' returns True, and an unknown ID with no likes returns False.
    ''' </summary>
    Public Function DeletePost(postID As Integer) As Boolean Implements IOfficeWallRepository.DeletePost
        Dim db As New OfficeWallEntities
        Try
            Dim postItem As Post = (From p In db.Posts Where p.PostID = postID).FirstOrDefault
            Dim postLikes As List(Of PostLike) = (From l In db.PostLikes Where l.PostID = postID).ToList
            If postLikes IsNot Nothing Then
                For Each postLikeItem As PostLike In postLikes
                    If postLikeItem IsNot Nothing Then
                        db.PostLikes.Remove(postLikeItem)
                    End If
                Next
            End If
            If postItem IsNot Nothing Then
                db.Posts.Remove(postItem)
            End If
            Return db.SaveChanges <> 0
        Finally
            If db IsNot Nothing Then db.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes every post dated strictly before dDate, together with the likes that point at those
    ''' posts.
    ''' </summary>
    Public Function DeletePost(dDate As Date) As Boolean Implements IOfficeWallRepository.DeletePost
        Dim db As New OfficeWallEntities
        Try
            Dim posts As List(Of Post) = (From p In db.Posts Where p.PostDate < dDate).ToList
            If posts Is Nothing Then
                Exit Function
            End If
            Dim postIDs() As Integer = (From p In posts Select p.PostID).ToArray
            ' Likes are matched by the IDs collected from the loaded posts, so only likes of posts
            ' being deleted are removed.
            Dim postLikes As List(Of PostLike) = (From l In db.PostLikes Where postIDs.Contains(l.PostID)).ToList
            If postLikes IsNot Nothing Then
                For Each postLikeItem As PostLike In postLikes
                    If postLikeItem IsNot Nothing Then
                        db.PostLikes.Remove(postLikeItem)
                    End If
                Next
            End If
            ' This first save commits the like deletions before any post is removed. If the later
            ' save fails, these likes stay deleted.
            db.SaveChanges()
            If posts IsNot Nothing Then
                For Each postItem As Post In posts
                    db.Posts.Remove(postItem)
                Next
            End If
            ' Only the post deletion counts toward the result. Three old posts with four likes
            ' return True, and no old posts returns False even when nothing else failed.
            Return db.SaveChanges <> 0
        Finally
            If db IsNot Nothing Then db.Dispose()
        End Try
    End Function

#End Region

#Region " Comment "

    Public Function CreateComment(comment As Comment) As Boolean Implements IOfficeWallRepository.CreateComment
        Return comment.Save()
    End Function

    Public Function FindComment(commentID As Integer) As Comment Implements IOfficeWallRepository.FindComment
        Using db As New OfficeWallEntities
            Dim dbSet As DbSet(Of Comment) = db.Comments
            Return (From c In dbSet Where c.CommentID = commentID).SingleOrDefault
        End Using
    End Function

    ''' <summary>
    ''' The list is built before the context is disposed, so callers get a complete list, which is
    ''' empty when the post has no comments.
    ''' </summary>
    Public Function GetComments(postID As Integer) As List(Of Comment) Implements IOfficeWallRepository.GetComments
        Using db As New OfficeWallEntities
            Dim dbSet As DbSet(Of Comment) = db.Comments
            Return (From c In dbSet Where c.PostID = postID).ToList
        End Using
    End Function

    Public Function DeleteComment(commentID As Integer) As Boolean Implements IOfficeWallRepository.DeleteComment
        Dim db As New OfficeWallEntities
        Try
            Dim commentItem As Comment = (From c In db.Comments Where c.CommentID = commentID).FirstOrDefault
            ' Likes are matched by CommentID, so PostLike rows can reference comments as well as
            ' posts and must go before the comment.
            Dim postLikes As List(Of PostLike) = (From l In db.PostLikes Where l.CommentID = commentID).ToList
            If postLikes IsNot Nothing Then
                For Each postLikeItem As PostLike In postLikes
                    If postLikeItem IsNot Nothing Then
                        db.PostLikes.Remove(postLikeItem)
                    End If
                Next
            End If
            If commentItem IsNot Nothing Then
                db.Comments.Remove(commentItem)
            End If
            Return db.SaveChanges <> 0
        Finally
            If db IsNot Nothing Then db.Dispose()
        End Try
    End Function

#End Region

#Region " Setting "

    ''' <summary>
    ''' Joins the users from LSPro.GetAllUsers in memory with all Setting rows by user key. The
    ''' Group Join keeps every user, and a user with no setting gets an empty uf group. ToArray runs
    ''' inside the Using block, so the settings are read before the context closes. The result is
    ''' typed Object because each element is an anonymous {u, uf} pair.
    ''' </summary>
    Public Function GetSettings(sessionKey As String, userKey As String) As Object Implements IOfficeWallRepository.GetSettings
        Using db As New OfficeWallEntities
            Return (From u In LSPro.GetAllUsers(sessionKey) _
                    Group Join f In (From s In db.Settings Select s) _
                    On u.userKey Equals f.UserKey _
                    Into uf = Group).ToArray
        End Using
    End Function

    Public Function FindSetting(userKey As String) As Setting Implements IOfficeWallRepository.FindSetting
        Using db As New OfficeWallEntities
            Dim dbSet As DbSet(Of Setting) = db.Settings
            ' FirstOrDefault takes the first match when a user key appears more than once and
            ' returns Nothing when it is absent.
            Return (From s In dbSet Where s.UserKey = userKey).FirstOrDefault
        End Using
    End Function

    Public Function SaveSetting(setting As Setting) As Boolean Implements IOfficeWallRepository.SaveSetting
        Return setting.Save()
    End Function

#End Region

#Region " ViewHistory "

    Public Function SaveViewHistory(userKey As String, userName As String) As Boolean Implements IOfficeWallRepository.SaveViewHistory
        Using db As New OfficeWallEntities
            Dim historys As DbSet(Of ViewHistory) = db.ViewHistorys
            ' The existing record is found by user name, not by key, and userKey is overwritten on
            ' each save.
            Dim vHistory As ViewHistory = (From v In historys Where v.Username = userName).FirstOrDefault
            If vHistory Is Nothing Then
                ' A new record leaves LastViewFavUserPostDate unset. Only an existing record with
                ' no value gets it filled with the current time.
                vHistory = New ViewHistory
            Else
                If vHistory.LastViewFavUserPostDate Is Nothing Then
                    vHistory.LastViewFavUserPostDate = Now
                End If
            End If
            vHistory.UserKey = userKey
            vHistory.Username = userName
            vHistory.LastViewDate = Now
            Return SaveViewHistory(vHistory)
        End Using
    End Function

    Public Function SaveFavUserPostDate(userKey As String, userName As String) As Boolean Implements IOfficeWallRepository.SaveFavUserPostDate
        Using db As New OfficeWallEntities
            Dim historys As DbSet(Of ViewHistory) = db.ViewHistorys
            Dim vHistory As ViewHistory = (From v In historys Where v.Username = userName).FirstOrDefault
            If vHistory Is Nothing Then
                vHistory = New ViewHistory
            End If
            vHistory.UserKey = userKey
            vHistory.Username = userName
            vHistory.LastViewDate = Now
            ' Both timestamps come from separate calls to Now, so they can differ by a few ticks.
            vHistory.LastViewFavUserPostDate = Now
            Return SaveViewHistory(vHistory)
        End Using
    End Function

    ''' <summary>
    ''' Both public history methods end here. This overload differs from the public one only by its
    ''' parameter type.
    ''' </summary>
    Private Function SaveViewHistory(history As ViewHistory) As Boolean
        Return history.Save()
    End Function

#End Region

End Class
