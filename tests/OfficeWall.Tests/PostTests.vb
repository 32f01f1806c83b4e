Imports System.Drawing
Imports System.IO

''' <summary>
''' Posts, comments, lists and user rights through AjaxRequest.aspx, as the wall's script calls it.
''' </summary>
Public Class PostTests

    ''' <summary>
    ''' Drives the wall's AJAX actions as the John, Mary and Admin users and checks each answer
    ''' twice: in the response text, and through Repo in the database or on disk under Wall.WebRoot.
    ''' Counts are read before acting and compared as differences, so posts that other tests leave
    ''' behind do not matter. Tests that narrow Mary's rights or upload a file undo this in a
    ''' Finally block, so a failed assert does not carry over into later tests. Keys reads one field
    ''' from each element of a JSON list as an Integer, using late binding. It throws
    ''' InvalidCastException if the list is not an Object() array.
    ''' </summary>
    Private Shared Function Keys(list As Object, field As String) As Integer()
        Return DirectCast(list, Object()).Select(Function(o) CInt(o(field))).ToArray()
    End Function

    ''' <summary>Takes a test's picture post (through deletepost) and its uploaded file out of Files.</summary>
    Private Shared Sub CleanUp(uploadName As String, postID As Integer)
        ' A postID of 0 means CreatePost threw before its result was assigned, so only the file is
        ' removed. Once a post is created the upload has already left Temp, and File.Delete does
        ' nothing for a missing file.
        If postID <> 0 Then John.Ajax("deletepost", "postid=" & postID)
        File.Delete(Path.Combine(Wall.WebRoot, "Files/Temp", uploadName))
    End Sub

    <Fact>
    Public Sub CreatePostAnswersTheNewPostAndRespectsPostingRights()
        ' The checkbox value "on" must come back as True in IsNoComments.
        Dim post = Repo.FindPost(John.CreatePost("Title=Hello&Message=World&IsNoComments=on"))
        Assert.Equal({"World", JohnKey}, {post.Message, post.UserKey})
        Assert.True(post.IsNoComments)

        ' Takes away Mary's right to post but keeps her right to comment. The Finally block puts
        ' both back to True.
        SetRights(MaryKey, False, True)
        Try
            ' Integer.MaxValue as the last post id makes the count cover all of Mary's posts, so
            ' the later comparison proves the refused call stored nothing.
            Dim before = Repo.GetPostCount(MaryKey, Integer.MaxValue, MaryKey)
            ' A refused post answers an empty string, not "False".
            Assert.Equal("", Mary.Ajax("createpost", "Title=T&Message=M"))
            Assert.Equal(before, Repo.GetPostCount(MaryKey, Integer.MaxValue, MaryKey))
        Finally
            SetRights(MaryKey, True, True)
        End Try
    End Sub

    <Fact>
    Public Sub CreatePostMovesTheUploadedPictureAndKeepsAThumbnail()
        ' A 4:3 picture of 800×600, so the thumbnail check expects exactly half of each side:
        ' 400×300.
        Dim name = John.Upload("p.jpg", Jpeg(800, 600))
        Dim id = 0
        Try
            ' id is assigned inside Try, so CleanUp still gets 0 if CreatePost fails. hfilename
            ' passes the name that Upload returned.
            id = John.CreatePost("Title=P&Message=M&hfilename=" & name)
            Dim post = Repo.FindPost(id)
            Assert.Equal({800, 600}, {post.ImageWidth, post.ImageHeight})
            ' The upload is moved, not copied: it is gone from Temp, and the full image and its
            ' thumbnail share post.FileName under Files/Post and Files/Post/Thumb.
            Assert.False(File.Exists(Path.Combine(Wall.WebRoot, "Files/Temp", name)))
            Assert.True(File.Exists(Path.Combine(Wall.WebRoot, "Files/Post", post.FileName)))
            ' Image.FromFile keeps the file locked until disposed, so Using must release it before
            ' CleanUp deletes the post.
            Using thumb = Image.FromFile(Path.Combine(Wall.WebRoot, "Files/Post/Thumb", post.FileName))
                Assert.Equal(New Size(400, 300), thumb.Size)
            End Using
        Finally
            CleanUp(name, id)
        End Try
    End Sub

    <Fact>
    Public Sub CreatePostByAnAdminWithNotifyToAllNotifiesEveryOtherUser()
        Dim id = Admin.CreatePost("Title=N&Message=M&NotifyToAll=on")
        ' And, not AndAlso, so both notifications are checked even when the first is missing. The
        ' author Admin must not be notified of his own post.
        Assert.True(Notified(JohnKey, id) And Notified(MaryKey, id))
        Assert.False(Notified(AdminKey, id))
    End Sub

    <Fact>
    Public Sub UpdatePostChangesTheMessage()
        Dim id = John.CreatePost()
        ' updatepost answers "True" or "False" as text. Mary is not the owner, so her change is
        ' refused and the message stays "Changed".
        Assert.Equal("True", John.Ajax("updatepost", "postid=" & id & "&message=Changed"))
        Assert.Equal("Changed", Repo.FindPost(id).Message)
        Assert.Equal("False", Mary.Ajax("updatepost", "postid=" & id & "&message=Mary"))
        Assert.Equal("Changed", Repo.FindPost(id).Message)
    End Sub

    <Fact>
    Public Sub DeletePostIsForTheOwnerOrAnAdminAndTakesItsFiles()
        Dim name = John.Upload("d.jpg", Jpeg(10, 10))
        Dim id = 0
        Try
            id = John.CreatePost("Title=P&Message=M&hfilename=" & name)
            Dim post = Repo.FindPost(id)
            ' Mary is refused before John deletes. Deleting removes the row and both image files.
            ' The last assert shows an admin may delete someone else's post.
            Assert.Equal("False", Mary.Ajax("deletepost", "postid=" & id))
            Assert.Equal("True", John.Ajax("deletepost", "postid=" & id))
            Assert.Null(Repo.FindPost(id))
            Assert.False(File.Exists(Path.Combine(Wall.WebRoot, "Files/Post", post.FileName)))
            Assert.False(File.Exists(Path.Combine(Wall.WebRoot, "Files/Post/Thumb", post.FileName)))
            Assert.Equal("True", Admin.Ajax("deletepost", "postid=" & Mary.CreatePost()))
        Finally
            CleanUp(name, id)
        End Try
    End Sub

    <Fact>
    Public Sub CreateCommentNotifiesThePostsOwnerOnly()
        Dim id = John.CreatePost()
        ' Json's result is indexed by late binding, and the CommentID value is converted into an
        ' Integer.
        Dim commentID As Integer = Mary.Json("createcomment", "postid=" & id & "&message=Hi")("CommentID")
        Dim own As Integer = John.Json("createcomment", "postid=" & id & "&message=Me")("CommentID")
        Assert.Equal("Hi", Repo.FindComment(commentID).Message)
        ' Mary's comment notifies John as the post's owner. John's own comment on his post does
        ' not.
        Assert.True(Notified(JohnKey, id, commentID))
        Assert.False(Notified(JohnKey, id, own))

        ' Keeps Mary's right to post but takes away her right to comment, the reverse of the first
        ' test.
        SetRights(MaryKey, True, False)
        Try
            Assert.Equal("", Mary.Ajax("createcomment", "postid=" & id & "&message=No"))
        Finally
            SetRights(MaryKey, True, True)
        End Try
        ' Two comments: Mary's "Hi" and John's "Me". The refused "No" adds none.
        Assert.Equal(2, Repo.GetComments(id).Count)
    End Sub

    <Fact>
    Public Sub UpdateCommentChangesTheMessage()
        Dim commentID As Integer = Mary.Json("createcomment", "postid=" & John.CreatePost() & "&message=Hi")("CommentID")
        Assert.Equal("True", Mary.Ajax("updatecomment", "commentid=" & commentID & "&message=Changed"))
        Assert.Equal("Changed", Repo.FindComment(commentID).Message)
        ' John owns the post but not the comment, so he cannot edit it.
        Assert.Equal("False", John.Ajax("updatecomment", "commentid=" & commentID & "&message=John"))
        Assert.Equal("Changed", Repo.FindComment(commentID).Message)
    End Sub

    <Fact>
    Public Sub DeleteCommentIsForTheOwnerOrAnAdminAndTakesItsNotifications()
        Dim id = John.CreatePost()
        Dim commentID As Integer = Mary.Json("createcomment", "postid=" & id & "&message=Hi")("CommentID")
        ' The post's owner still cannot delete another user's comment. Only the comment's author
        ' or an admin can, and deleting it also removes the notification it raised.
        Assert.Equal("False", John.Ajax("deletecomment", "commentid=" & commentID))
        Assert.Equal("True", Mary.Ajax("deletecomment", "commentid=" & commentID))
        Assert.Null(Repo.FindComment(commentID))
        Assert.False(Notified(JohnKey, id, commentID))
        commentID = Mary.Json("createcomment", "postid=" & id & "&message=Hi")("CommentID")
        Assert.Equal("True", Admin.Ajax("deletecomment", "commentid=" & commentID))
    End Sub

    <Fact>
    Public Sub PostListPagesAndFilters()
        ' With psize=1, Total still counts all of John's posts, so two new posts raise it by
        ' exactly two.
        Dim before As Integer = John.Json("postlist", "pindex=0&psize=1&fuserkey=" & JohnKey)("Total")
        Dim first = John.CreatePost(), second = John.CreatePost()
        Dim page = John.Json("postlist", "pindex=0&psize=1&fuserkey=" & JohnKey)
        Assert.Equal(before + 2, page("Total"))
        ' Newest first: page 0 holds the second post and page 1 the first. A postid parameter
        ' narrows the list to that single post.
        Assert.Equal({second}, Ids(page("Data")))
        Assert.Equal({first}, Ids(John.Json("postlist", "pindex=1&psize=1&fuserkey=" & JohnKey)("Data")))
        Assert.Equal({first}, Ids(John.Json("postlist", "postid=" & first)("Data")))

        ' Unfollowing first means the follow starts from the same state whether or not an earlier
        ' run left it in place.
        Mary.Ajax("deletefriend", "fuserkey=" & JohnKey)
        Mary.Ajax("savefriend", "fuserkey=" & JohnKey & "&fdname=John")
        Dim followed = Mary.Json("postlist", "type=AFU")("Data")
        Assert.Contains(second, Ids(followed))
        ' type=AFU lists only posts by users Mary follows, so every entry carries John's key.
        Assert.All(DirectCast(followed, Object()), Sub(p) Assert.Equal(JohnKey, p("UserKey")))

        Mary.Ajax("saveflag", "postid=" & first & "&flag=1")
        ' type=F lists only the caller's flagged posts: the flagged first post is there, the
        ' unflagged second is not.
        Dim flagged = Ids(Mary.Json("postlist", "type=F")("Data"))
        Assert.Contains(first, flagged)
        Assert.DoesNotContain(second, flagged)
    End Sub

    <Fact>
    Public Sub PostDetailAnswersThatPostAsSeenByTheCaller()
        Dim id = John.CreatePost()
        Dim detail = Mary.Json("postdetail", "postid=" & id)
        Assert.Equal({id}, Ids(detail))
        ' postdetail answers a one-element list. IsDelete is False because Mary neither owns the
        ' post nor is an admin.
        Assert.False(detail(0)("IsDelete"))
    End Sub

    <Fact>
    Public Sub CommentListAnswersUpToTenCommentsInOrder()
        Mary.Ajax("createcomment", "postid=" & John.CreatePost() & "&message=Hi")
        ' With no parameters, commentlist still holds at least the comment just made and never
        ' more than ten, in ascending id order.
        Dim ids = Keys(Mary.Json("commentlist"), "CommentID")
        Assert.InRange(ids.Length, 1, 10)
        Assert.Equal(ids.OrderBy(Function(i) i), ids)
    End Sub

    <Fact>
    Public Sub LatestPostListListsOnlyPostsSinceTheLastView()
        ' Backdated ten minutes, so it falls before the view time that the next call records.
        Dim old = NewPost(JohnKey, Now.AddMinutes(-10))
        ' This first call only marks the moment of viewing, and its answer is ignored.
        Mary.Ajax("latestpostlist")
        Dim fresh = John.CreatePost()
        Dim latest = Ids(Mary.Json("latestpostlist"))
        Assert.Contains(fresh, latest)
        Assert.DoesNotContain(old.PostID, latest)
    End Sub

    <Fact>
    Public Sub LatestCommentListListsOnlyCommentsSinceTheLastView()
        Dim id = John.CreatePost()
        ' Same pattern as for posts: a backdated comment, a call to mark the view, then a fresh
        ' comment.
        Dim old = NewComment(id, JohnKey, Now.AddMinutes(-10))
        Mary.Ajax("latestcommentlist")
        Dim fresh As Integer = John.Json("createcomment", "postid=" & id & "&message=New")("CommentID")
        Dim latest = Keys(Mary.Json("latestcommentlist"), "CommentID")
        Assert.Contains(fresh, latest)
        Assert.DoesNotContain(old.CommentID, latest)
    End Sub

    <Fact>
    Public Sub GetPostCountCountsPostsBelowTheLastOne()
        Dim first = John.CreatePost(), second = John.CreatePost()
        ' Counts posts below lpid that match the filter. With lpid=second and postid=first, the
        ' first post lies below, giving "1". With lpid=first and postid=first nothing lies below
        ' it, giving "0".
        Assert.Equal("1", John.Ajax("getpostcount", "lpid=" & second & "&postid=" & first & "&fuserkey=" & JohnKey))
        Assert.Equal("0", John.Ajax("getpostcount", "lpid=" & first & "&postid=" & first))
        Mary.Ajax("saveflag", "postid=" & first & "&flag=1")
        ' The flagged first post lies below second but not below itself, so the count at second is
        ' one higher.
        Assert.Equal(CInt(Mary.Ajax("getpostcount", "type=F&lpid=" & first)) + 1, CInt(Mary.Ajax("getpostcount", "type=F&lpid=" & second)))
    End Sub

    <Fact>
    Public Sub CreateSettingIsListedByUserList()
        Try
            ' createsetting answers lowercase "true". userlist answers each user as a u object
            ' with its uf settings, in the order Admin, John, Mary.
            Assert.Equal("true", Admin.Ajax("createsetting", "username=mary&userkey=" & MaryKey & "&ispost=true&iscomment=false"))
            Dim users = DirectCast(Admin.Json("userlist")("Data"), Object())
            Assert.Equal({AdminKey, JohnKey, MaryKey}, users.Select(Function(u) CStr(u("u")("UserKey"))))
            Assert.False(users.Single(Function(u) u("u")("UserKey") = MaryKey)("uf")(0)("IsComment"))
            ' A non-admin gets an empty answer, and the stored setting keeps IsComment False.
            Assert.Equal("", Mary.Ajax("createsetting", "username=mary&userkey=" & MaryKey & "&ispost=true&iscomment=true"))
            Assert.False(Repo.FindSetting(MaryKey).IsComment)
        Finally
            ' Restores Mary's rights whether or not the asserts passed.
            SetRights(MaryKey, True, True)
        End Try
    End Sub

End Class
