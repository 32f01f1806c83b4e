''' <summary>
''' Likes, flags, followed users, notifications and the advanced setting through AjaxRequest.aspx.
''' </summary>
Public Class SocialTests

    ''' <summary>
    ''' Exercises likes, flags, follows, notifications and the advanced setting as the John, Mary
    ''' and Admin users. Answers are checked in the AJAX text and, where needed, through Repo or a
    ''' fresh OfficeWallEntities context. Follow tests remove the follow first, so they start from
    ''' the same state on every run. Sleeps keep post times apart from the view times the requests
    ''' save. Field gathers one named field from each element of a JSON array by late binding, and
    ''' throws if the answer is not an Object() array.
    ''' </summary>
    Private Shared Function Field(list As Object, name As String) As Object()
        Return DirectCast(list, Object()).Select(Function(o) o(name)).ToArray()
    End Function

    <Fact>
    Public Sub SaveLikeOnAPostIsStoredOnceNotifiesTheOwnerAndGoesWithLikeZero()
        Dim id = John.CreatePost()
        Assert.Equal("True", Mary.Ajax("savelike", "postid=" & id & "&like=1"))
        ' A second like by the same user answers "False", and only one like is stored.
        Assert.Equal("False", Mary.Ajax("savelike", "postid=" & id & "&like=1"))
        Assert.Single(DirectCast(Repo.GetPostLike(JohnKey, id, 0), Object()))
        Dim likeID = Repo.FindPostLike(id, 0, MaryKey).LikeID
        ' The owner's notification is tied to the like's id. like=0 removes both the like and that
        ' notification.
        Assert.True(Notified(JohnKey, id, 0, likeID))

        Assert.Equal("True", Mary.Ajax("savelike", "postid=" & id & "&like=0"))
        Assert.Null(Repo.FindPostLike(id, 0, MaryKey))
        Assert.False(Notified(JohnKey, id, 0, likeID))
    End Sub

    <Fact>
    Public Sub SaveLikeOnACommentNotifiesTheCommentsOwner()
        Dim id = Mary.CreatePost()
        Dim commentID As Integer = John.Json("createcomment", "postid=" & id & "&message=Hi")("CommentID")
        ' The commentid parameter makes this a like on the comment: no post like appears, and the
        ' comment's author John is notified, not the post's owner Mary.
        Assert.Equal("True", Mary.Ajax("savelike", "postid=" & id & "&commentid=" & commentID & "&like=1"))
        Dim likeID = Repo.FindPostLike(id, commentID, MaryKey).LikeID
        Assert.Null(Repo.FindPostLike(id, 0, MaryKey))
        Assert.True(Notified(JohnKey, id, commentID, likeID))

        Assert.Equal("True", Mary.Ajax("savelike", "postid=" & id & "&commentid=" & commentID & "&like=0"))
        Assert.Null(Repo.FindPostLike(id, commentID, MaryKey))
        Assert.False(Notified(JohnKey, id, commentID, likeID))
    End Sub

    <Fact>
    Public Sub PostLikeListPutsTheCallerFirst()
        Dim id = John.CreatePost()
        Mary.Ajax("savelike", "postid=" & id & "&like=1")
        John.Ajax("savelike", "postid=" & id & "&like=1")
        ' Mary sees herself as "You" first, then John under his display name.
        Assert.Equal({"You", "John Smith"}, Field(Mary.Json("postlikelist", "postid=" & id & "&commentid=0"), "DisplayName"))
    End Sub

    <Fact>
    Public Sub LatestPostLikeListListsOthersLikes()
        Dim id = John.CreatePost()
        Mary.Ajax("savelike", "postid=" & id & "&like=1")
        John.Ajax("savelike", "postid=" & id & "&like=1")
        ' Filtered to this post, because likes from other tests also appear. John's own like is
        ' left out and only Mary's is listed.
        Dim likes = DirectCast(John.Json("latestpostlikelist"), Object()).Where(Function(l) l("PostID") = id)
        Assert.Equal({"Mary Jones"}, likes.Select(Function(l) CStr(l("DisplayName"))))
    End Sub

    <Fact>
    Public Sub SaveFlagCountsInGetFlagPostCount()
        Dim id = John.CreatePost()
        ' Measured relative to the current count, since flags from other tests persist.
        Dim before = CInt(Mary.Ajax("getflagpostcount"))
        Assert.Equal("True", Mary.Ajax("saveflag", "postid=" & id & "&flag=1"))
        Assert.Equal(before + 1, CInt(Mary.Ajax("getflagpostcount")))
        Assert.Equal("True", Mary.Ajax("saveflag", "postid=" & id & "&flag=0"))
        Assert.Equal(before, CInt(Mary.Ajax("getflagpostcount")))
    End Sub

    <Fact>
    Public Sub SaveFriendKeepsTheKeyAsSentAndDeleteFriendRemovesIt()
        ' A key containing "+" and "/" checks that these characters come back exactly as sent.
        Dim key = "a+" & NewKey() & "/b"
        Assert.Equal("True", Admin.Ajax("savefriend", "fuserkey=" & key & "&fdname=Friend"))
        Assert.Contains(key, Field(Admin.Json("friendlist"), "FriendUserKey"))
        Assert.Equal("True", Admin.Ajax("deletefriend", "fuserkey=" & key))
        Assert.DoesNotContain(key, Field(Admin.Json("friendlist"), "FriendUserKey"))
    End Sub

    <Fact>
    Public Sub FavUserPostCountCountsFollowedUsersNewPostsThenStartsAfresh()
        Admin.Ajax("deletefriend", "fuserkey=" & JohnKey)
        Admin.Ajax("savefriend", "fuserkey=" & JohnKey & "&fdname=John")
        ' The first call sets the starting point. Two John posts count, Mary's does not, and the
        ' next call answers "0" because counting restarts.
        Admin.Ajax("favuserpostcount")
        Threading.Thread.Sleep(1500)
        John.CreatePost()
        John.CreatePost()
        Mary.CreatePost()
        Assert.Equal("2", Admin.Ajax("favuserpostcount"))
        Assert.Equal("0", Admin.Ajax("favuserpostcount"))

        Threading.Thread.Sleep(1500)
        John.CreatePost()
        Threading.Thread.Sleep(1500)
        ' savefavuserviewpostdate marks the newer John post as seen, so the count drops to "0".
        Assert.Equal("True", Admin.Ajax("savefavuserviewpostdate"))
        Assert.Equal("0", Admin.Ajax("favuserpostcount"))
    End Sub

    <Fact>
    Public Sub NotificationListMarksTheNotificationsViewed()
        Dim id = John.CreatePost()
        Mary.Ajax("createcomment", "postid=" & id & "&message=One")
        Assert.NotEqual("0", John.Ajax("notificationcount"))
        ' Reading the unread list marks those entries viewed, so the count falls to "0" and a
        ' second read is empty.
        Assert.Contains(id, Field(John.Json("notificationlist", "unreadonly=1"), "PostID"))
        Assert.Equal("0", John.Ajax("notificationcount"))
        Assert.Empty(DirectCast(John.Json("notificationlist", "unreadonly=1"), Object()))

        Mary.Ajax("createcomment", "postid=" & id & "&message=Two")
        Assert.Equal("1", John.Ajax("notificationcount"))
        ' The full list also holds the already viewed "C" entry, and reading it marks the new one
        ' viewed.
        Dim all = DirectCast(John.Json("notificationlist"), Object()).Where(Function(n) n("PostID") = id)
        Assert.Equal({"C", "C"}, all.Select(Function(n) CStr(n("Type"))))
        Assert.Equal("0", John.Ajax("notificationcount"))
    End Sub

    <Fact>
    Public Sub UpdateNotificationMarksItRead()
        Dim n = NewNotification(John.CreatePost(), JohnKey)
        ' Answers lowercase "true". A new context reads IsRead straight from the database.
        Assert.Equal("true", John.Ajax("updatenotification", "notifyid=" & n.NotificationID))
        Using db As New OfficeWallEntities
            Assert.True(db.Notifications.Find(n.NotificationID).IsRead)
        End Using
    End Sub

    <Fact>
    Public Sub SaveAdvancedSettingIsAnsweredByAdvancedSetting()
        Assert.Equal("true", Admin.Ajax("saveadvancedsetting", "postdeleteperiod=45"))
        Assert.Equal(45, Admin.Json("advancedsetting")("PostDeletePeriod"))
        Assert.Equal("true", Admin.Ajax("saveadvancedsetting", "postdeleteperiod=60"))
        Assert.Equal(60, Admin.Json("advancedsetting")("PostDeletePeriod"))
        ' A non-admin is answered "false", and the period stays at 60.
        Assert.Equal("false", Mary.Ajax("saveadvancedsetting", "postdeleteperiod=1"))
        Assert.Equal(60, Admin.Json("advancedsetting")("PostDeletePeriod"))
    End Sub

End Class
