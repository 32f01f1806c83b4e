Imports System.Data.Entity

''' <summary>
''' The data library through New OfficeWallRepository against MariaDB, as the pages use it.
''' </summary>
Public Class RepositoryTests

    ''' <summary>
    ''' Calls OfficeWallRepository through Repo and the NewPost, NewComment, NewLike and
    ''' NewNotification helpers against the shared MariaDB database. Many results are read by late
    ''' binding, because several methods answer untyped objects or lists. Most tests take fresh user
    ''' keys from NewKey and filter by them, so results involve only rows the test made itself. The
    ''' first test lists tables through information_schema, which depends on the schema being named
    ''' officewall. The last test turns to MemoryCacheManager and the Get extension on
    ''' ICacheManager.
    ''' </summary>
    <Fact>
    Public Sub DatabaseAndTablesAreCreatedOnFirstUse()
        ' Any repository call is enough to open the database, so the tables are then expected to
        ' exist. Names are compared ignoring case, since MariaDB may store table names in lower
        ' case.
        Repo.FindAdvancedSetting()
        Using db As New OfficeWallEntities
            Dim tables = db.Database.SqlQuery(Of String)("SELECT table_name FROM information_schema.tables WHERE table_schema = 'officewall'").ToList()
            For Each name In {"Post", "Comment", "PostLike", "Flag", "UserFriend", "Notification", "Setting", "ViewHistory", "AdvancedSetting"}
                Assert.Contains(name, tables, StringComparer.OrdinalIgnoreCase)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub GetAllPostPagesNewestFirstAndFilters()
        Dim author = NewKey(), viewer = NewKey()
        Dim posts = {NewPost(author), NewPost(author), NewPost(author)}
        Dim total As Integer
        ' Page size 2 over three posts: page 0 holds index 2 then index 1, newest first, and page
        ' 1 holds index 0. total is ByRef and counts all three whatever the page.
        Dim page0 = Repo.GetAllPost(viewer, viewer, False, 0, 2, total, author)
        Assert.Equal(3, total)
        Assert.Equal({posts(2).PostID, posts(1).PostID}, Ids(page0))
        Assert.Equal({posts(0).PostID}, Ids(Repo.GetAllPost(viewer, viewer, False, 1, 2, total, author)))
        ' Page size 0 returns the whole match, and a post id filter makes total 1.
        Assert.Equal({posts(1).PostID}, Ids(Repo.GetAllPost(viewer, viewer, False, 0, 0, total, author, posts(1).PostID)))
        Assert.Equal(1, total)

        ' The True argument asks for followed users' posts. The list is empty until viewer follows
        ' author, then holds all three.
        Assert.Empty(Ids(Repo.GetAllPost(viewer, viewer, False, 0, 0, total, "", 0, True)))
        Repo.CreateUserFriend(New UserFriend With {.UserKey = viewer, .FriendUserKey = author, .FriendDisplayName = "A"})
        Assert.Equal(3, Ids(Repo.GetAllPost(viewer, viewer, False, 0, 0, total, "", 0, True)).Length)

        Repo.CreateFlag(New Flag With {.PostID = posts(0).PostID, .UserKey = viewer})
        ' The next argument lists only posts the caller flagged.
        Assert.Equal({posts(0).PostID}, Ids(Repo.GetAllPost(viewer, viewer, False, 0, 0, total, "", 0, False, True)))
    End Sub

    <Fact>
    Public Sub GetAllPostShowsLikesFlagsAndCommentsAsSeenByTheCaller()
        Dim author = NewKey(), viewer = NewKey()
        Dim post = NewPost(author)
        Dim comment = NewComment(post.PostID, viewer)
        NewLike(post.PostID, viewer)
        NewLike(post.PostID, author, comment.CommentID)
        Repo.CreateFlag(New Flag With {.PostID = post.PostID, .UserKey = viewer})
        Dim total As Integer

        ' IsLike and IsFlag come back as 1 or 0, not Boolean. Likers appear by display name, here
        ' "D" followed by the key.
        Dim seen = Repo.GetAllPost(viewer, viewer, False, 0, 0, total, author)(0)
        Assert.False(seen.IsDelete)
        Assert.Equal(1, seen.IsLike)
        Assert.Equal(1, seen.IsFlag)
        Assert.Equal(1, seen.PostLikeCount)
        Assert.Equal({"D" & viewer}, seen.PostLike)
        Dim c = seen.PostComment(0)
        ' viewer wrote the comment, so may delete it. author liked it, so IsLike is 0 for viewer.
        Assert.True(c.IsDelete)
        Assert.Equal(1, c.CommentLikeCount)
        Assert.Equal(0, c.IsLike)
        Assert.Equal({"D" & author}, c.CommentLike)

        Dim byAuthor = Repo.GetAllPost(author, author, False, 0, 0, total, author)(0)
        ' Seen by author, the post can be deleted but is neither liked nor flagged by him. The
        ' comment is not his to delete, but he has liked it.
        Assert.True(byAuthor.IsDelete)
        Assert.Equal(0, byAuthor.IsLike)
        Assert.Equal(0, byAuthor.IsFlag)
        Assert.False(byAuthor.PostComment(0).IsDelete)
        Assert.Equal(1, byAuthor.PostComment(0).IsLike)
        ' With the admin argument True, even a stranger's view allows deleting.
        Assert.True(Repo.GetAllPost(NewKey(), "x", True, 0, 0, total, author)(0).IsDelete)
    End Sub

    <Fact>
    Public Sub GetLatestPostsAndCommentsListOnlyWhatCameAfterTheLastView()
        Dim viewer = NewKey(), author = NewKey()
        ' Both are dated ten minutes before SaveViewHistory marks the view, so neither may appear.
        ' The recent ones come after the mark.
        Dim oldPost = NewPost(author, Now.AddMinutes(-10))
        Dim oldComment = NewComment(oldPost.PostID, author, Now.AddMinutes(-10))
        Repo.SaveViewHistory(viewer, viewer)
        Dim recentPost = NewPost(author)
        Dim recentComment = NewComment(oldPost.PostID, author)

        Dim posts = Ids(Repo.GetLatestPosts(viewer, False))
        Assert.Contains(recentPost.PostID, posts)
        Assert.DoesNotContain(oldPost.PostID, posts)
        ' GetLatestComments answers an untyped enumerable, so each item is cast to Object and
        ' CommentID is read late bound.
        Dim comments = DirectCast(Repo.GetLatestComments(viewer, False), IEnumerable).Cast(Of Object).Select(Function(c) CInt(c.CommentID)).ToList()
        Assert.Contains(recentComment.CommentID, comments)
        Assert.DoesNotContain(oldComment.CommentID, comments)
    End Sub

    <Fact>
    Public Sub GetNotificationListsViewedOnesThatGetLatestNotificationLeavesOut()
        Dim user = NewKey()
        Dim post = NewPost(NewKey())
        Dim viewed = NewNotification(post.PostID, user, isViewed:=True)
        Dim unviewed = NewNotification(post.PostID, user)
        Dim ids = Function(list As Object) DirectCast(list, IEnumerable).Cast(Of Object).Select(Function(n) CInt(n.NotificationID)).ToArray()

        ' GetLatestNotification leaves out viewed ones. GetNotification lists both in id order,
        ' and the count covers only the unviewed one.
        Assert.Equal({unviewed.NotificationID}, ids(Repo.GetLatestNotification(user)))
        Assert.Equal({viewed.NotificationID, unviewed.NotificationID}, ids(Repo.GetNotification(user)))
        Assert.Equal(1, Repo.GetNotificationCount(user))
    End Sub

    <Fact>
    Public Sub DeleteNotificationKeepsTheNewestTenReadOnes()
        Dim user = NewKey()
        Dim post = NewPost(NewKey())
        ' Twelve read notifications dated from −19 up to −8 minutes (i − 20 for i = 1 to 12), plus
        ' one unread at −30.
        Dim read = Enumerable.Range(1, 12).Select(Function(i) NewNotification(post.PostID, user, True, True, Now.AddMinutes(i - 20))).ToList()
        Dim unread = NewNotification(post.PostID, user, True, False, Now.AddMinutes(-30))

        ' Keeping the newest ten read ones plus the unread gives 11. The two oldest read ones, at
        ' −19 and −18, go. A second call finds nothing to remove and answers False.
        Assert.True(Repo.DeleteNotification(user))
        Dim left = DirectCast(Repo.GetNotification(user), IEnumerable).Cast(Of Object).Select(Function(n) CInt(n.NotificationID)).ToList()
        Assert.Equal(11, left.Count)
        Assert.Contains(unread.NotificationID, left)
        Assert.DoesNotContain(read(0).NotificationID, left)
        Assert.DoesNotContain(read(1).NotificationID, left)
        Assert.False(Repo.DeleteNotification(user))
    End Sub

    <Fact>
    Public Sub DeletePostByDateRemovesOnlyOlderPostsWithTheirLikes()
        Dim author = NewKey()
        Dim oldPost = NewPost(author, Now.AddDays(-100))
        Dim oldComment = NewComment(oldPost.PostID, author)
        NewLike(oldPost.PostID, author)
        NewLike(oldPost.PostID, author, oldComment.CommentID)
        Dim recentPost = NewPost(author, Now.AddDays(-10))

        ' The cutoff is 50 days back: the 100-day post goes with its comment and both likes, and
        ' the 10-day post stays.
        Assert.True(Repo.DeletePost(Now.AddDays(-50)))
        Assert.Null(Repo.FindPost(oldPost.PostID))
        Assert.Null(Repo.FindPostLike(oldPost.PostID, 0, author))
        Assert.Null(Repo.FindComment(oldComment.CommentID))
        Assert.NotNull(Repo.FindPost(recentPost.PostID))
    End Sub

    <Fact>
    Public Sub FindAndDeletePostLikeTellAPostLikeFromACommentLike()
        Dim user = NewKey()
        Dim post = NewPost(user)
        Dim comment = NewComment(post.PostID, user)
        Dim postLike = NewLike(post.PostID, user)
        Dim commentLike = NewLike(post.PostID, user, comment.CommentID)

        ' CommentID 0 selects the like on the post itself, and a real comment id selects that
        ' comment's like.
        Assert.Equal(postLike.LikeID, Repo.FindPostLike(post.PostID, 0, user).LikeID)
        Assert.Equal(commentLike.LikeID, Repo.FindPostLike(post.PostID, comment.CommentID, user).LikeID)
        ' Deleting the post like leaves the comment like alone. Deleting it again answers False.
        Assert.True(Repo.DeletePostLike(post.PostID, 0, user))
        Assert.Null(Repo.FindPostLike(post.PostID, 0, user))
        Assert.NotNull(Repo.FindPostLike(post.PostID, comment.CommentID, user))
        Assert.False(Repo.DeletePostLike(post.PostID, 0, user))
    End Sub

    <Fact>
    Public Sub GetPostLikePutsTheCallerFirstAsYou()
        Dim viewer = NewKey(), a = NewKey(), b = NewKey()
        Dim post = NewPost(a)
        Dim likeA = NewLike(post.PostID, a)
        NewLike(post.PostID, viewer)
        Dim likeB = NewLike(post.PostID, b)

        Dim likes = Repo.GetPostLike(viewer, post.PostID, 0)
        ' The caller's like comes first as "You", then the others newest first: b was liked after
        ' a.
        Assert.Equal({"You", "D" & b, "D" & a}, DirectCast(likes, Object()).Select(Function(l) CStr(l.DisplayName)))
        Assert.Equal(1, likes(0).IsMe)
        Assert.Equal(0, likes(1).IsMe)
        ' A comment id with no likes gives an empty array.
        Assert.Empty(DirectCast(Repo.GetPostLike(viewer, post.PostID, 1), Object()))
    End Sub

    <Fact>
    Public Sub GetFavUserPostCountCountsOnlyFollowedUsersPostsAfterTheLastView()
        Dim viewer = NewKey(), followed = NewKey()
        Assert.Equal(0, Repo.GetFavUserPostCount(viewer))
        Repo.CreateUserFriend(New UserFriend With {.UserKey = viewer, .FriendUserKey = followed, .FriendDisplayName = "F"})
        ' The view date is saved before the posts are made. The post dated ten minutes back and
        ' the one by an unfollowed user are not counted, leaving 2.
        Repo.SaveFavUserPostDate(viewer, viewer)
        NewPost(followed, Now.AddMinutes(-10))
        NewPost(followed, Now.AddMinutes(1))
        NewPost(followed, Now.AddMinutes(2))
        NewPost(NewKey(), Now.AddMinutes(1))

        Assert.Equal(2, Repo.GetFavUserPostCount(viewer))
    End Sub

    <Fact>
    Public Sub MemoryCacheManagerCachesThroughCacheExtensions()
        Dim cache As ICacheManager = New MemoryCacheManager
        Dim key = NewKey(), calls = 0
        ' The first Get runs the factory and caches "v".
        Assert.Equal("v", cache.Get(key & "a", Function() As String
                                                    calls += 1
                                                    Return "v"
                                                End Function))
        ' The second Get returns the cached "v" without running its factory, so calls stays at 1
        ' and "w" never appears.
        Assert.Equal("v", cache.Get(key & "a", Function() As String
                                                    calls += 1
                                                    Return "w"
                                                End Function))
        Assert.Equal(1, calls)

        cache.Get(key & "n", Function() As String
                                 calls += 1
                                 Return Nothing
                             End Function)
        ' A factory that returns Nothing leaves no entry in the cache.
        Assert.False(cache.IsSet(key & "n"))

        cache.Set("other" & key, 1, 60)
        ' RemoveByPattern takes a regular expression: "^" & key matches only keys that start with
        ' key, so "other" & key survives.
        cache.RemoveByPattern("^" & key)
        Assert.False(cache.IsSet(key & "a"))
        Assert.True(cache.IsSet("other" & key))
    End Sub

End Class
