Imports System.Drawing
Imports System.IO
Imports System.Web.Script.Serialization
Imports OfficeWall.Entity

Partial Public Class AjaxRequest
    Inherits OfficeWallWebPage

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        If String.IsNullOrEmpty(Session("OfficeWallOMUserName")) Then
            Response.Write("SESSION EXPIRED")
            Response.End()
        Else
            ProcessAction()
        End If
    End Sub
#Region "ProcessAction"
    Private Sub ProcessAction()
        Dim OfficeMessageWallConfig As String = String.Empty
        Dim jsSerializer As New JavaScriptSerializer()
        Dim _uname As String = Convert.ToString(Session("OfficeWallOMUserName"))
        Dim _ukey As String = Convert.ToString(Session("OfficeWallOMUserKey"))
        Dim _dname As String = Convert.ToString(Session("OfficeWallOMDisplayName"))
        Dim _mode As String = Request("mode").ToLower
        Dim _objectType As String = Request("type")
        Dim fUserKey As String = Request("fuserkey")
        Dim postID As Integer = Convert.ToInt64(Request("postid"))

        Dim _isAdmin As Boolean = Convert.ToBoolean(Session("OfficeWallOMIsAdmin"))
        Dim _isADFU As Boolean = IIf(_objectType = "AFU", True, False) 'Popup in AD friend user selection - is show all post
        Dim _isFav As Boolean = IIf(_objectType = "F", True, False) 'Popup in Favourite post - is show all post

        Dim _pageIndex As Int16 = Convert.ToInt16(Request("pindex"))
        Dim _pageSize As Int16 = Convert.ToInt16(Request("psize"))
        Dim _isCommentCreated As Boolean = False


        If Not String.IsNullOrEmpty(fUserKey) Then
            fUserKey = ReplaceKey(fUserKey)
        Else
            fUserKey = String.Empty
        End If

        Select Case _mode
                'POST
            Case "createpost"
                If Not _isAdmin Then
                    Dim setting As Setting = OfficeWallRepository.FindSetting(_ukey)
                    If setting IsNot Nothing Then
                        If setting.IsPost = False Then
                            WriteConent("")
                            Exit Sub
                        End If
                    End If
                End If

                Dim fileName As String = Request("hfilename")
                Dim rp As New Post
                rp.Username = _uname
                rp.UserKey = _ukey
                rp.DisplayName = _dname
                rp.PostDate = Now
                rp.Message = Request("Message")
                rp.Title = Request("Title")
                rp.IsNoComments = IIf(Request("IsNoComments") = "on", True, False)
                OfficeWallRepository.CreatePost(rp)

                If Not String.IsNullOrEmpty(fileName) Then
                    rp.FileName = String.Format("{0}F{1}{2}", rp.PostID, Format(Now, "yyyyMMdd"), Path.GetExtension(fileName))
                    MoveFile(fileName, rp.FileName)

                    Using img As Image = Image.FromFile(Path.Combine(Context.Server.MapPath("./Files/Post/"), rp.FileName))
                        rp.ImageWidth = img.Width
                        rp.ImageHeight = img.Height
                    End Using
                    OfficeWallRepository.UpdatePost(rp)
                End If
                If _isAdmin Then
                    If Request("NotifyToAll") = "on" Then
                        SaveNotification(rp.PostID, 0, 0, True, "")
                    End If
                End If
                Dim likes(-1) As String
                Dim cmtKeys(-1) As String
                WriteConent(jsSerializer.Serialize(New With {.PostID = rp.PostID, .Title = rp.Title, .IsNoComments = rp.IsNoComments, .UserKey = rp.UserKey, .Username = rp.Username, .DisplayName = rp.DisplayName, .Message = rp.Message, .IsDelete = True, .PostDate = rp.PostDate, .CurDate = Now, .FileName = rp.FileName, .ImageWidth = rp.ImageWidth, .ImageHeight = rp.ImageHeight, .PostComment = likes, .PostLike = cmtKeys, .PostLikeCount = 0, .IsLike = 0, .IsFlag = 0}))

            Case "updatepost"
                If Not _isAdmin Then
                    Dim setting As Setting = OfficeWallRepository.FindSetting(_ukey)
                    If setting IsNot Nothing Then
                        If setting.IsPost = False Then
                            WriteConent("")
                            Exit Sub
                        End If
                    End If
                End If

                Dim udp As Post = OfficeWallRepository.FindPost(postID)
                If udp IsNot Nothing Then
                    If Not _isAdmin And Not udp.UserKey = _ukey Then
                        WriteConent("False")
                        Exit Sub
                    End If
                    udp.Message = Request("message")
                    WriteConent(OfficeWallRepository.CreatePost(udp))
                End If
            Case "deletepost"
                Dim dp As Post = OfficeWallRepository.FindPost(postID)
                If dp IsNot Nothing Then
                    If Not _isAdmin Then
                        If Not dp.UserKey = _ukey Then
                            WriteConent("False")
                            Exit Sub
                        End If

                        Dim setting As Setting = OfficeWallRepository.FindSetting(_ukey)
                        If setting IsNot Nothing Then
                            If setting.IsPost = False Then
                                WriteConent("False")
                                Exit Sub
                            End If
                        End If
                    End If

                    DeleteFile(dp.FileName)
                    WriteConent(OfficeWallRepository.DeletePost(postID))
                Else
                    WriteConent("False")
                End If

                'COMMENT
            Case "createcomment"
                If Not _isAdmin Then
                    Dim setting As Setting = OfficeWallRepository.FindSetting(_ukey)
                    If setting IsNot Nothing Then
                        If setting.IsComment = False Then
                            WriteConent("")
                            Exit Sub
                        End If
                    End If
                End If

                Dim rc As New Comment
                rc.PostID = postID
                rc.Username = _uname
                rc.UserKey = _ukey
                rc.DisplayName = _dname
                rc.CommentDate = Now
                rc.Message = Request("message")
                _isCommentCreated = OfficeWallRepository.CreateComment(rc)

                If _isCommentCreated Then
                    Dim post As Post = OfficeWallRepository.FindPost(rc.PostID)
                    SaveNotification(rc.PostID, rc.CommentID, 0, False, post.UserKey)
                End If
                Dim likes(-1) As String

                WriteConent(jsSerializer.Serialize(New With {.PostID = rc.PostID, .UserKey = rc.UserKey, .Username = rc.Username, .DisplayName = rc.DisplayName, .CommentDate = rc.CommentDate, .CurDate = Now, .IsDelete = True, .CommentID = rc.CommentID, .Message = rc.Message, .CommentLikeCount = 0, .IsLike = 0, .CommentLike = likes}))

            Case "updatecomment"
                If Not _isAdmin Then
                    Dim setting As Setting = OfficeWallRepository.FindSetting(_ukey)
                    If setting IsNot Nothing Then
                        If setting.IsComment = False Then
                            WriteConent("")
                            Exit Sub
                        End If
                    End If
                End If

                Dim udc As Comment = OfficeWallRepository.FindComment(Convert.ToInt64(Request("commentid")))
                If udc IsNot Nothing Then
                    If Not _isAdmin And Not udc.UserKey = _ukey Then
                        WriteConent("False")
                        Exit Sub
                    End If
                    udc.Message = Request("message")
                    WriteConent(OfficeWallRepository.CreateComment(udc))
                End If
            Case "deletecomment"
                Dim commentID As Integer = Convert.ToInt64(Request("commentid"))
                If Not _isAdmin Then
                    Dim cmt As Comment = OfficeWallRepository.FindComment(commentID)
                    If cmt IsNot Nothing Then
                        If Not cmt.UserKey = _ukey Then
                            WriteConent("False")
                            Exit Sub
                        End If

                        Dim setting As Setting = OfficeWallRepository.FindSetting(_ukey)
                        If setting IsNot Nothing Then
                            If setting.IsComment = False Then
                                WriteConent("False")
                                Exit Sub
                            End If
                        End If
                    End If
                End If
                OfficeWallRepository.DeleteNotification(commentID, 0)
                WriteConent(OfficeWallRepository.DeleteComment(commentID))

                'LIKE
            Case "savelike"
                Dim _isLike As Boolean = IIf(Val(Request("like")) = 1, True, False)
                Dim commentID As Integer = Convert.ToInt64(Request("commentid"))
                Dim [like] As PostLike = OfficeWallRepository.FindPostLike(postID, commentID, _ukey)
                If _isLike Then
                    If [like] Is Nothing Then
                        [like] = New PostLike
                        [like].LikeID = 0
                        [like].PostID = postID
                        If commentID > 0 Then
                            [like].CommentID = commentID
                        End If
                        [like].Username = _uname
                        [like].UserKey = _ukey
                        [like].DisplayName = _dname
                        [like].LikeDate = Now
                        _isCommentCreated = OfficeWallRepository.CreatePostLike([like])
                        If _isCommentCreated Then
                            Dim ownerkey As String = String.Empty
                            If commentID = 0 Then
                                Dim place As Post = OfficeWallRepository.FindPost(postID)
                                If Not place Is Nothing Then
                                    ownerkey = place.UserKey
                                End If
                            Else
                                Dim place As Comment = OfficeWallRepository.FindComment(commentID)
                                If Not place Is Nothing Then
                                    ownerkey = place.UserKey
                                End If
                            End If

                            SaveNotification(postID, commentID, [like].LikeID, False, ownerkey)
                        End If
                    End If
                    WriteConent(_isCommentCreated)
                Else
                    If Not [like] Is Nothing Then
                        OfficeWallRepository.DeleteNotification(commentID, [like].LikeID)
                    End If
                    WriteConent(OfficeWallRepository.DeletePostLike(postID, commentID, _ukey))
                End If
            Case "postlikelist"
                WriteConent(jsSerializer.Serialize(OfficeWallRepository.GetPostLike(_ukey, postID, Convert.ToInt64(Request("commentid")))))

            Case "latestpostlikelist"
                WriteConent(jsSerializer.Serialize(OfficeWallRepository.GetLatestPostLike(_ukey)))

            Case "saveflag"
                Dim _isFlag As Boolean = IIf(Val(Request("flag")) = 1, True, False)
                If _isFlag Then
                    Dim rp As New Flag
                    rp.FlagID = 0
                    rp.PostID = postID
                    rp.UserKey = _ukey
                    WriteConent(OfficeWallRepository.CreateFlag(rp))
                Else
                    WriteConent(OfficeWallRepository.DeleteFlag(postID, _ukey))
                End If

                'FRIEND
            Case "savefriend"
                Dim rf As New UserFriend
                rf.FriendID = 0
                rf.UserKey = _ukey
                rf.FriendUserKey = fUserKey
                rf.FriendDisplayName = Request("fdname")
                WriteConent(OfficeWallRepository.CreateUserFriend(rf))

            Case "deletefriend"
                WriteConent(OfficeWallRepository.DeleteUserFriend(_ukey, fUserKey))
            Case "friendlist"
                WriteConent(jsSerializer.Serialize(OfficeWallRepository.GetUserFriend(_ukey)))

            Case "notificationlist"
                Dim unreadOnly As Boolean = Convert.ToInt16(Request("unreadonly")) = 1
                Dim rs As String
                If unreadOnly Then
                    rs = jsSerializer.Serialize(OfficeWallRepository.GetLatestNotification(_ukey))
                Else
                    rs = jsSerializer.Serialize(OfficeWallRepository.GetNotification(_ukey))
                End If
                OfficeWallRepository.UpdateNotification(_ukey)
                WriteConent(rs)
            Case "notificationcount"
                WriteConent(jsSerializer.Serialize(OfficeWallRepository.GetNotificationCount(_ukey)))
            Case "updatenotification"
                Dim notifyid As Integer = Convert.ToInt32(Request("notifyid"))
                WriteConent(jsSerializer.Serialize(OfficeWallRepository.UpdateNotification(notifyid)))
                'ADVANCED SETTING
            Case "saveadvancedsetting"
                If Not _isAdmin Then
                    WriteConent(jsSerializer.Serialize(False))
                    Exit Sub
                End If
                Dim rs As AdvancedSetting = OfficeWallRepository.FindAdvancedSetting
                If rs Is Nothing Then
                    rs = New AdvancedSetting
                End If
                rs.PostDeletePeriod = Convert.ToInt16(Request("postdeleteperiod"))
                WriteConent(jsSerializer.Serialize(OfficeWallRepository.CreateAdvancedSetting(rs)))
            Case "advancedsetting"
                WriteConent(jsSerializer.Serialize(OfficeWallRepository.GetAdvancedSetting))

            Case "postlist"
                'POSTS AND COMMENT
                Dim totalRow As Integer
                Dim list = OfficeWallRepository.GetAllPost(_ukey, _uname, _isAdmin, _pageIndex, _pageSize, totalRow, fUserKey, postID, _isADFU, _isFav)
                WriteConent(jsSerializer.Serialize(New With {.Total = totalRow, .Data = list}))
            Case "postdetail"
                WriteConent(jsSerializer.Serialize(OfficeWallRepository.GetPost(postID, _ukey, _isAdmin)))
            Case "commentlist"
                WriteConent(jsSerializer.Serialize(OfficeWallRepository.GetAllComment(_ukey, _isAdmin)))
            Case "latestpostlist"
                WriteConent(jsSerializer.Serialize(OfficeWallRepository.GetLatestPosts(_ukey, _isAdmin)))
            Case "latestcommentlist"
                WriteConent(jsSerializer.Serialize(OfficeWallRepository.GetLatestComments(_ukey, _isAdmin)))
                'USER
            Case "userlist"
                Dim list = OfficeWallRepository.GetSettings(Session("OfficeWallOMSessionKey"), _ukey)
                WriteConent(jsSerializer.Serialize(New With {.PageIndex = 1, .Total = 0, .Data = list}))
            Case "createsetting"
                If _isAdmin And (Not String.IsNullOrEmpty(Request("username")) And Not String.IsNullOrEmpty(Request("userkey"))) Then
                    Dim setting = OfficeWallRepository.FindSetting(Request("userkey"))
                    If setting Is Nothing Then
                        setting = New Setting
                    End If
                    setting.Username = Request("username")
                    setting.UserKey = Request("userkey")
                    setting.IsPost = Request("ispost")
                    setting.IsComment = Request("iscomment")

                    OfficeWallRepository.SaveSetting(setting)
                    WriteConent("true")
                End If
            Case "getpostcount"
                If _objectType = "F" Then
                    WriteConent(OfficeWallRepository.GetFlagPostCount(_ukey, Request("lpid")))
                Else
                    WriteConent(OfficeWallRepository.GetPostCount(_ukey, Request("lpid"), fUserKey, postID, _isADFU))
                End If
            Case "getflagpostcount"
                WriteConent(OfficeWallRepository.GetFlagPostCount(_ukey))
            Case "favuserpostcount"
                Dim count As Int16 = OfficeWallRepository.GetFavUserPostCount(_ukey)
                OfficeWallRepository.SaveFavUserPostDate(_ukey, _uname)
                WriteConent(count)
            Case "savefavuserviewpostdate"
                WriteConent(OfficeWallRepository.SaveFavUserPostDate(_ukey, _uname))
        End Select
    End Sub
#End Region

#Region "File"
    Private Sub MoveFile(ByVal sourceFName As String, ByVal destFname As String)
        Dim temppath As String = Context.Server.MapPath("./Files/Temp")
        Dim savingpath As String = Context.Server.MapPath("./Files/Post")
        Dim savingThumbpath As String = Context.Server.MapPath("./Files/Post/Thumb")

        If Not Directory.Exists(savingpath) Then
            Directory.CreateDirectory(savingpath)
        End If

        If Not Directory.Exists(savingThumbpath) Then
            Directory.CreateDirectory(savingThumbpath)
        End If

        temppath = Path.Combine(temppath, Path.GetFileName(sourceFName))
        savingpath = Path.Combine(savingpath, destFname)
        savingThumbpath = Path.Combine(savingThumbpath, destFname)

        If File.Exists(temppath) Then
            File.Copy(temppath, savingpath)
            ResizeImage.Resize(temppath, savingThumbpath, New System.Drawing.Size(400, 400), True)

            File.Delete(temppath)
        End If
    End Sub

    Private Sub DeleteFile(ByVal fName As String)
        If String.IsNullOrEmpty(fName) Then
            Return
        End If
        Dim savingpath As String = Path.Combine(Context.Server.MapPath("./Files/Post"), fName)
        Dim savingThumbpath As String = Path.Combine(Context.Server.MapPath("./Files/Post/Thumb"), fName)
        If File.Exists(savingpath) Then
            File.Delete(savingpath)
        End If

        If File.Exists(savingThumbpath) Then
            File.Delete(savingThumbpath)
        End If
    End Sub
#End Region

    Private Sub WriteConent(ByVal message As String)
        Dim _uname As String = Session("OfficeWallOMUserName")
        Dim _ukey As String = Session("OfficeWallOMUserKey")
        If Not String.IsNullOrEmpty(_uname) Then
            Dim mode As String = Request("mode").ToLower
            Select Case mode.ToLower
                Case "postlist", "commentlist", "latestpostlist", "latestcommentlist", "oldpostlist", "latestpostlikelist"
                    OfficeWallRepository.SaveViewHistory(_ukey, _uname)
            End Select
        End If
        Response.Write(message)
        Response.End()
    End Sub

    Private Function ReplaceKey(ByVal ukey As String) As Object
        Return ukey.Replace(" ", "+").Replace("\/", "/")
    End Function
End Class
