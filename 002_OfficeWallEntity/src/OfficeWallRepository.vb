' Reads wall posts and comments from the OfficeWallEntities context and returns them as arrays of
' anonymous objects that carry delete, like and flag markers for the current user. Each public
' method opens its own context, narrows an IQueryable with Where clauses or joins, and passes it
' to GetPostQuery or CommentQuery. Those helpers run the query before the Using block disposes the
' context. GetLastView supplies the cut-off date for the two "latest" methods.
Imports System.Data.Entity
Partial Public Class OfficeWallRepository
    Implements IOfficeWallRepository


#Region " Get method"
    ''' <summary>
    ''' Every filter given narrows the same query, so they combine as AND. fUserKey keeps one
    ''' author's posts, postID keeps one post, isFavUserPost keeps posts by people the current user
    ''' has as friends, and isFlagPost keeps posts the current user flagged. totalRows is filled by
    ''' GetPostQuery.
    ''' </summary>
    Public Function GetAllPost(ByVal currentUserKey As String, ByVal userName As String, _
        ByVal isAdmin As Boolean, _
        ByVal pageIndex As Integer, ByVal pageSize As Integer, _
        ByRef totalRows As Integer, Optional ByVal fUserKey As String = "", _
        Optional ByVal postID As Integer = 0, _
        Optional ByVal isFavUserPost As Boolean = False, Optional ByVal isFlagPost As Boolean = False) As Object Implements IOfficeWallRepository.GetAllPost
        Using db As New OfficeWallEntities
            Dim postQry As IQueryable(Of Post) = db.Posts
            If Not String.IsNullOrEmpty(fUserKey) Then 'filter by UserKey 
                postQry = postQry.Where(Function(p) p.UserKey = fUserKey)
            End If

            If postID > 0 Then ' view detail post
                postQry = postQry.Where(Function(p) p.PostID = postID)
            End If

            If isFavUserPost Then ' filter by UserKey
                ' The join emits one copy of a post for each matching UserFriends row, so the same
                ' friend pair stored twice would repeat that friend's posts.
                postQry = (From p In postQry
                           Join f In db.UserFriends
                               On p.UserKey Equals f.FriendUserKey
                           Where f.UserKey = currentUserKey
                           Select p)
            End If

            If isFlagPost Then
                postQry = (From p In postQry
                           Join f In db.Flags
                               On p.PostID Equals f.PostID
                           Where f.UserKey = currentUserKey
                           Select p)
            End If

            ' GetPostQuery materializes everything it returns, so the result stays readable after
            ' the context is disposed here.
            Return GetPostQuery(db, postQry, currentUserKey, isAdmin, _
                                pageIndex, pageSize, totalRows)
        End Using
    End Function
    ''' <summary>
    ''' No paging is passed, so the result is an array of zero or one post, and its totalRows is
    ''' discarded.
    ''' </summary>
    Public Function GetPost(ByVal postID As Integer, ByVal currentUserKey As String, _
        ByVal isAdmin As Boolean) As Object Implements IOfficeWallRepository.GetPost
        Using db As New OfficeWallEntities
            Dim postQry = db.Posts.Where(Function(p) p.PostID = postID)
            Return GetPostQuery(db, postQry, currentUserKey, isAdmin)
        End Using
    End Function

    Public Function GetAllComment(ByVal currentUserKey As String, ByVal isAdmin As Boolean) As Object Implements IOfficeWallRepository.GetAllComment
        Using db As New OfficeWallEntities
            ' The take of 10 keeps the ten lowest CommentIDs across all posts, with no filter by
            ' post or user.
            Return CommentQuery(db.Comments, currentUserKey, isAdmin, 10)
        End Using
    End Function

    Public Function GetLatestComments(ByVal currentUserKey As String, ByVal isAdmin As Boolean) As Object Implements IOfficeWallRepository.GetLatestComments
        Using db As New OfficeWallEntities
            Dim lastView As Date = GetLastView(db, currentUserKey)
            ' Only comments dated after GetLastView's cut-off are kept, and all of them are
            ' returned, with no take limit.
            Return CommentQuery(db.Comments.Where(Function(c) c.CommentDate > lastView), currentUserKey, isAdmin)
        End Using
    End Function

    ''' <summary>
    ''' Comments in CommentID order; a take above zero keeps only that many.
    ''' </summary>
    Private Function CommentQuery(ByVal comments As IQueryable(Of Comment), ByVal currentUserKey As String, ByVal isAdmin As Boolean, Optional ByVal take As Integer = 0) As Object
        ' IsDelete is true when the current user wrote the comment or is an admin.
        Dim commentQry = comments.Select(Function(c) New With {
                                             c.PostID, c.UserKey, c.Username, c.DisplayName, c.CommentDate,
                                             .CurDate = Now(),
                                             .IsDelete = c.UserKey = currentUserKey Or isAdmin = True,
                                             c.CommentID, c.Message
                                             }).OrderBy(Function(c) c.CommentID)
        ' ToArray runs the query here, while the caller's context is still open.
        Return If(take > 0, commentQry.Take(take), commentQry).ToArray()
    End Function

    Public Function GetLatestPosts(ByVal currentUserKey As String, ByVal isAdmin As Boolean) As Object Implements IOfficeWallRepository.GetLatestPosts
        Using db As New OfficeWallEntities
            Dim lastView As Date = GetLastView(db, currentUserKey)

            ' Keeps posts dated after the cut-off, which GetLastView has already moved one minute
            ' earlier.
            Dim postQry = db.Posts.Where(Function(u) u.PostDate > lastView)

            Return GetPostQuery(db, postQry, currentUserKey, isAdmin)
        End Using
    End Function

    Private Function GetLastView(ByVal db As OfficeWallEntities, ByVal currentUserKey As String) As Date
        'Get latest view
        Dim lastView As Date = db.ViewHistorys.Where(Function(h) h.UserKey = currentUserKey).Select(Function(h) h.LastViewDate).FirstOrDefault()
        ' With no ViewHistory row, FirstOrDefault gives the default date, so what came since 1900
        ' is listed.
        If lastView.Year <= 1900 Then
            lastView = Convert.ToDateTime("01/01/1900")
        End If
        ' Reaches one minute back, e.g. a last view at 10:05 lists what came after 10:04.
        Return DateAdd(DateInterval.Minute, -1, lastView)
    End Function

    ''' <summary>
    ''' Newest first; totalRows counts every post in postQry, and a pageSize above zero keeps page
    ''' pageIndex (from 0). Comments and likes are read for the kept posts only, then shaped as
    ''' the createpost and createcomment answers of the wall.
    ''' </summary>
    Private Function GetPostQuery(ByVal db As OfficeWallEntities, ByVal postQry As IQueryable(Of Post), _
        ByVal currentUserKey As String, ByVal isAdmin As Boolean, _
        Optional ByVal pageIndex As Integer = 0, Optional ByVal pageSize As Integer = 0, _
        Optional ByRef totalRows As Integer = 0) As Object
        ' Counted before paging, so totalRows covers the whole filtered set, not just the returned
        ' page.
        totalRows = postQry.Count()
        ' LINQ to Entities needs an ordering before Skip. Descending PostID also puts the newest
        ' posts first.
        postQry = postQry.OrderByDescending(Function(p) p.PostID)
        If pageSize > 0 Then
            ' For example, pageIndex 2 and pageSize 10 skips 20 posts and returns posts 21 to 30.
            postQry = postQry.Skip(pageIndex * pageSize).Take(pageSize)
        End If
        ' The page is loaded first so that its IDs can limit the comment, like and flag reads to
        ' the posts actually returned.
        Dim posts = postQry.ToList()
        Dim postIDs = posts.Select(Function(p) p.PostID).ToList()
        Dim comments = db.Comments.Where(Function(c) postIDs.Contains(c.PostID)).OrderBy(Function(c) c.CommentID).ToList()
        ' Post likes and comment likes are read together here. A like with no CommentID belongs to
        ' the post, and one with a CommentID belongs to that comment.
        Dim likes = db.PostLikes.Where(Function(l) postIDs.Contains(l.PostID)).ToList()
        ' Only the current user's flags are read, so IsFlag marks posts that this user flagged.
        Dim flags = db.Flags.Where(Function(f) f.UserKey = currentUserKey And postIDs.Contains(f.PostID)).Select(Function(f) f.PostID).ToList()

        ' The nesting is built in memory from the lists already loaded, so no further queries run.
        ' For example, if three likes on a post have no CommentID and one of them is the current
        ' user's, the post gets PostLikeCount 3 and IsLike 1.
        Return (From p In posts
                Let postLikes = likes.Where(Function(l) l.PostID = p.PostID And Not l.CommentID.HasValue)
                Select New With {
                    p.PostID, p.Title, p.IsNoComments, p.UserKey, p.Username, p.DisplayName, p.Message,
                    .IsDelete = p.UserKey = currentUserKey Or isAdmin,
                    p.PostDate, .CurDate = Now, p.FileName, p.ImageWidth, p.ImageHeight,
                    .PostComment = (From c In comments Where c.PostID = p.PostID
                                    Let commentLikes = likes.Where(Function(l) l.CommentID.HasValue AndAlso l.CommentID.Value = c.CommentID)
                                    Select New With {
                                        c.PostID, c.UserKey, c.Username, c.DisplayName, c.CommentDate, .CurDate = Now,
                                        .IsDelete = c.UserKey = currentUserKey Or isAdmin,
                                        c.CommentID, c.Message,
                                        .CommentLikeCount = commentLikes.Count(),
                                        .IsLike = If(commentLikes.Any(Function(l) l.UserKey = currentUserKey), 1, 0),
                                        .CommentLike = commentLikes.Select(Function(l) l.DisplayName).ToArray()
                                    }).ToArray(),
                    .PostLike = postLikes.Select(Function(l) l.DisplayName).ToArray(),
                    .PostLikeCount = postLikes.Count(),
                    .IsLike = If(postLikes.Any(Function(l) l.UserKey = currentUserKey), 1, 0),
                    .IsFlag = If(flags.Contains(p.PostID), 1, 0)
                }).ToArray()
    End Function


#End Region

End Class
