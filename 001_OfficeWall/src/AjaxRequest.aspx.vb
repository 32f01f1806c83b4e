Imports System.Drawing
Imports System.IO
Imports System.Web.Script.Serialization
Imports OfficeWall.Entity

Partial Public Class AjaxRequest
    Inherits OfficeWallWebPage

    ''' <summary>
    ''' Every request to this page goes through the session check first, and only a session holding
    ''' a user name reaches ProcessAction.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        If String.IsNullOrEmpty(Session(OfficeWallUserNameKey)) Then
            ' A request with no user name in session gets the plain text SESSION EXPIRED instead
            ' of JSON. Response.End stops the page there, so no action runs.
            Response.Write("SESSION EXPIRED")
            Response.End()
        Else
            ProcessAction()
        End If
    End Sub
#Region "ProcessAction"
    ''' <summary>
    ''' Dispatches on the lower-cased mode parameter to repository calls and sends the reply through
    ''' WriteContent. WriteContent ends the response, so nothing after a WriteContent call in a case
    ''' is reached. Modes not listed fall through the Select and the response ends empty. Some cases
    ''' that find no record also write nothing.
    ''' </summary>
    Private Sub ProcessAction()
        Dim jsSerializer As New JavaScriptSerializer()
        ' Identity comes from the session, not the request, so owner fields on new posts, comments
        ' and likes are set to the signed-in user.
        Dim _uname As String = Convert.ToString(Session(OfficeWallUserNameKey))
        Dim _ukey As String = Convert.ToString(Session(OfficeWallUserKey))
        Dim _dname As String = Convert.ToString(Session(OfficeWallDisplayNameKey))
        Dim _mode As String = Request("mode").ToLower
        Dim _objectType As String = Request("type")
        Dim fUserKey As String = Request("fuserkey")
        ' A missing postid converts to 0. The Int64 result is narrowed to Integer, so a value
        ' outside Integer range throws here.
        Dim postID As Integer = Convert.ToInt64(Request("postid"))

        Dim _isAdmin As Boolean = Convert.ToBoolean(Session(OfficeWallIsAdminKey))
        Dim _isFavUserPost As Boolean = IIf(_objectType = "AFU", True, False) 'Popup in AD friend user selection - is show all post
        Dim _isFlagPost As Boolean = IIf(_objectType = "F", True, False) 'Popup in Favourite post - is show all post

        ' Missing pindex or psize convert to 0. These two values are passed only to GetAllPost in
        ' postlist.
        Dim _pageIndex As Int16 = Convert.ToInt16(Request("pindex"))
        Dim _pageSize As Int16 = Convert.ToInt16(Request("psize"))
        Dim _isCreated As Boolean = False


        ' A null fuserkey becomes String.Empty, so the friend, list and count calls receive an
        ' empty key rather than Nothing.
        If Not String.IsNullOrEmpty(fUserKey) Then
            fUserKey = ReplaceKey(fUserKey)
        Else
            fUserKey = String.Empty
        End If

        Select Case _mode
                'POST
            Case "createpost"
                ' Non-admins are refused only when a Setting exists for them with IsPost False. No
                ' Setting means posting is allowed, and a refusal is an empty reply.
                If Not _isAdmin Then
                    Dim setting As Setting = OfficeWallRepository.FindSetting(_ukey)
                    If setting IsNot Nothing Then
                        If setting.IsPost = False Then
                            WriteContent("")
                            Exit Sub
                        End If
                    End If
                End If

                ' hfilename names an upload that MoveFile looks for in Files/Temp; only its
                ' file-name part is used there.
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

                ' The name is built from rp.PostID, which is read only after CreatePost has run.
                ' Example: post 42 with upload photo.jpg becomes 42F, then today's date as eight
                ' yyyyMMdd digits, then .jpg.
                If Not String.IsNullOrEmpty(fileName) Then
                    rp.FileName = String.Format("{0}F{1}{2}", rp.PostID, Format(Now, "yyyyMMdd"), Path.GetExtension(fileName))
                    MoveFile(fileName, rp.FileName)

                    ' Width and height are read from the full-size copy MoveFile has just written,
                    ' so MoveFile must come first. The Using block releases the image file before
                    ' UpdatePost stores name and size.
                    Using img As Image = Image.FromFile(Path.Combine(Context.Server.MapPath("./Files/Post/"), rp.FileName))
                        rp.ImageWidth = img.Width
                        rp.ImageHeight = img.Height
                    End Using
                    OfficeWallRepository.UpdatePost(rp)
                End If
                If _isAdmin Then
                    ' Only admins can broadcast, and only when the NotifyToAll checkbox posts
                    ' "on". The notification is saved with the broadcast flag True and an empty
                    ' owner key.
                    If Request("NotifyToAll") = "on" Then
                        SaveNotification(rp.PostID, 0, 0, True, "")
                    End If
                End If
                ' Zero-length arrays make the serializer emit [] rather than null for PostComment
                ' and PostLike.
                Dim comments(-1) As String
                Dim likes(-1) As String
                ' The reply holds the saved fields plus fixed zero values for a post that has no
                ' likes or flags yet. CurDate sends the server's current time alongside PostDate.
                WriteContent(jsSerializer.Serialize(New With {.PostID = rp.PostID, .Title = rp.Title, .IsNoComments = rp.IsNoComments, .UserKey = rp.UserKey, .Username = rp.Username, .DisplayName = rp.DisplayName, .Message = rp.Message, .IsDelete = True, .PostDate = rp.PostDate, .CurDate = Now, .FileName = rp.FileName, .ImageWidth = rp.ImageWidth, .ImageHeight = rp.ImageHeight, .PostComment = comments, .PostLike = likes, .PostLikeCount = 0, .IsLike = 0, .IsFlag = 0}))

            Case "updatepost"
                If Not _isAdmin Then
                    Dim setting As Setting = OfficeWallRepository.FindSetting(_ukey)
                    If setting IsNot Nothing Then
                        If setting.IsPost = False Then
                            WriteContent("")
                            Exit Sub
                        End If
                    End If
                End If

                ' A post that is not found gets no reply text. Non-admins may only edit their own
                ' post. Only Message changes, and the loaded post is saved back through
                ' CreatePost, whose result is written as is.
                Dim udp As Post = OfficeWallRepository.FindPost(postID)
                If udp IsNot Nothing Then
                    If Not _isAdmin And Not udp.UserKey = _ukey Then
                        WriteContent("False")
                        Exit Sub
                    End If
                    udp.Message = Request("message")
                    WriteContent(OfficeWallRepository.CreatePost(udp))
                End If
            Case "deletepost"
                ' Unlike create and update, a refused delete answers False rather than an empty
                ' string, and a missing post also answers False.
                Dim dp As Post = OfficeWallRepository.FindPost(postID)
                If dp IsNot Nothing Then
                    If Not _isAdmin Then
                        If Not dp.UserKey = _ukey Then
                            WriteContent("False")
                            Exit Sub
                        End If

                        Dim setting As Setting = OfficeWallRepository.FindSetting(_ukey)
                        If setting IsNot Nothing Then
                            If setting.IsPost = False Then
                                WriteContent("False")
                                Exit Sub
                            End If
                        End If
                    End If

                    ' The image files are removed before the record. DeleteFile returns at once
                    ' when the post has no file name.
                    DeleteFile(dp.FileName)
                    WriteContent(OfficeWallRepository.DeletePost(postID))
                Else
                    WriteContent("False")
                End If

                'COMMENT
            Case "createcomment"
                ' Same rule as for posts, but on IsComment: refused only when a Setting exists for
                ' the user with IsComment False.
                If Not _isAdmin Then
                    Dim setting As Setting = OfficeWallRepository.FindSetting(_ukey)
                    If setting IsNot Nothing Then
                        If setting.IsComment = False Then
                            WriteContent("")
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
                ' The owner notification is saved only when the comment was stored. It uses
                ' rc.CommentID as read after CreateComment, and the UserKey of the post being
                ' commented on.
                _isCreated = OfficeWallRepository.CreateComment(rc)

                If _isCreated Then
                    Dim post As Post = OfficeWallRepository.FindPost(rc.PostID)
                    SaveNotification(rc.PostID, rc.CommentID, 0, False, post.UserKey)
                End If
                ' An empty array makes CommentLike serialize as [] for a new comment.
                Dim likes(-1) As String

                WriteContent(jsSerializer.Serialize(New With {.PostID = rc.PostID, .UserKey = rc.UserKey, .Username = rc.Username, .DisplayName = rc.DisplayName, .CommentDate = rc.CommentDate, .CurDate = Now, .IsDelete = True, .CommentID = rc.CommentID, .Message = rc.Message, .CommentLikeCount = 0, .IsLike = 0, .CommentLike = likes}))

            Case "updatecomment"
                If Not _isAdmin Then
                    Dim setting As Setting = OfficeWallRepository.FindSetting(_ukey)
                    If setting IsNot Nothing Then
                        If setting.IsComment = False Then
                            WriteContent("")
                            Exit Sub
                        End If
                    End If
                End If

                ' A comment that is not found gets no reply. Non-admins may only edit their own
                ' comment, and the loaded comment is saved back through CreateComment.
                Dim udc As Comment = OfficeWallRepository.FindComment(Convert.ToInt64(Request("commentid")))
                If udc IsNot Nothing Then
                    If Not _isAdmin And Not udc.UserKey = _ukey Then
                        WriteContent("False")
                        Exit Sub
                    End If
                    udc.Message = Request("message")
                    WriteContent(OfficeWallRepository.CreateComment(udc))
                End If
            Case "deletecomment"
                ' Admins delete without any lookup. For others, a comment that is found must be
                ' theirs, and their Setting must not have IsComment False; refusals answer False.
                Dim commentID As Integer = Convert.ToInt64(Request("commentid"))
                If Not _isAdmin Then
                    Dim cmt As Comment = OfficeWallRepository.FindComment(commentID)
                    If cmt IsNot Nothing Then
                        If Not cmt.UserKey = _ukey Then
                            WriteContent("False")
                            Exit Sub
                        End If

                        Dim setting As Setting = OfficeWallRepository.FindSetting(_ukey)
                        If setting IsNot Nothing Then
                            If setting.IsComment = False Then
                                WriteContent("False")
                                Exit Sub
                            End If
                        End If
                    End If
                End If
                ' The notification tied to this comment, with like ID 0, is removed before the
                ' comment itself.
                OfficeWallRepository.DeleteNotification(commentID, 0)
                WriteContent(OfficeWallRepository.DeleteComment(commentID))

                'LIKE
            Case "savelike"
                ' Only like=1 means like. Any other value, including a missing one (Val gives 0),
                ' means unlike.
                Dim _isLike As Boolean = IIf(Val(Request("like")) = 1, True, False)
                Dim commentID As Integer = Convert.ToInt64(Request("commentid"))
                Dim [like] As PostLike = OfficeWallRepository.FindPostLike(postID, commentID, _ukey)
                ' Liking twice creates nothing. With a like already present, _isCreated stays
                ' False and the reply is False.
                If _isLike Then
                    If [like] Is Nothing Then
                        [like] = New PostLike
                        [like].LikeID = 0
                        [like].PostID = postID
                        ' A commentID of 0 means the like is on the post itself, and CommentID is
                        ' then left at its default.
                        If commentID > 0 Then
                            [like].CommentID = commentID
                        End If
                        [like].Username = _uname
                        [like].UserKey = _ukey
                        [like].DisplayName = _dname
                        [like].LikeDate = Now
                        _isCreated = OfficeWallRepository.CreatePostLike([like])
                        If _isCreated Then
                            ' The notification goes to the owner of what was liked: the post when
                            ' commentID is 0, otherwise the comment. If that record is missing,
                            ' the owner key stays empty. [like].LikeID is read after
                            ' CreatePostLike has run.
                            Dim ownerkey As String = String.Empty
                            If commentID = 0 Then
                                Dim post As Post = OfficeWallRepository.FindPost(postID)
                                If Not post Is Nothing Then
                                    ownerkey = post.UserKey
                                End If
                            Else
                                Dim comment As Comment = OfficeWallRepository.FindComment(commentID)
                                If Not comment Is Nothing Then
                                    ownerkey = comment.UserKey
                                End If
                            End If

                            SaveNotification(postID, commentID, [like].LikeID, False, ownerkey)
                        End If
                    End If
                    WriteContent(_isCreated)
                Else
                    ' The notification is removed using the existing like's ID before the like row
                    ' goes. If no like exists, only DeletePostLike runs.
                    If Not [like] Is Nothing Then
                        OfficeWallRepository.DeleteNotification(commentID, [like].LikeID)
                    End If
                    WriteContent(OfficeWallRepository.DeletePostLike(postID, commentID, _ukey))
                End If
            Case "postlikelist"
                WriteContent(jsSerializer.Serialize(OfficeWallRepository.GetPostLike(_ukey, postID, Convert.ToInt64(Request("commentid")))))

            Case "latestpostlikelist"
                WriteContent(jsSerializer.Serialize(OfficeWallRepository.GetLatestPostLike(_ukey)))

            Case "saveflag"
                Dim _isFlag As Boolean = IIf(Val(Request("flag")) = 1, True, False)
                ' flag=1 creates a flag for this post and user. Any other value deletes the user's
                ' flag on the post.
                If _isFlag Then
                    Dim flag As New Flag
                    flag.FlagID = 0
                    flag.PostID = postID
                    flag.UserKey = _ukey
                    WriteContent(OfficeWallRepository.CreateFlag(flag))
                Else
                    WriteContent(OfficeWallRepository.DeleteFlag(postID, _ukey))
                End If

                'FRIEND
            Case "savefriend"
                ' fUserKey has already passed through ReplaceKey at the top. fdname is stored
                ' exactly as sent.
                Dim rf As New UserFriend
                rf.FriendID = 0
                rf.UserKey = _ukey
                rf.FriendUserKey = fUserKey
                rf.FriendDisplayName = Request("fdname")
                WriteContent(OfficeWallRepository.CreateUserFriend(rf))

            Case "deletefriend"
                WriteContent(OfficeWallRepository.DeleteUserFriend(_ukey, fUserKey))
            Case "friendlist"
                WriteContent(jsSerializer.Serialize(OfficeWallRepository.GetUserFriend(_ukey)))

            Case "notificationlist"
                ' unreadonly=1 selects GetLatestNotification. The list is serialized before
                ' UpdateNotification runs for the user, so the reply reflects the state from
                ' before that update.
                Dim unreadOnly As Boolean = Convert.ToInt16(Request("unreadonly")) = 1
                Dim rs As String
                If unreadOnly Then
                    rs = jsSerializer.Serialize(OfficeWallRepository.GetLatestNotification(_ukey))
                Else
                    rs = jsSerializer.Serialize(OfficeWallRepository.GetNotification(_ukey))
                End If
                OfficeWallRepository.UpdateNotification(_ukey)
                WriteContent(rs)
            Case "notificationcount"
                WriteContent(jsSerializer.Serialize(OfficeWallRepository.GetNotificationCount(_ukey)))
            Case "updatenotification"
                ' Updates a single notification by its ID and returns the serialized result.
                Dim notifyid As Integer = Convert.ToInt32(Request("notifyid"))
                WriteContent(jsSerializer.Serialize(OfficeWallRepository.UpdateNotification(notifyid)))
                'ADVANCED SETTING
            Case "saveadvancedsetting"
                ' Only admins may change this setting; everyone else gets a serialized false.
                If Not _isAdmin Then
                    WriteContent(jsSerializer.Serialize(False))
                    Exit Sub
                End If
                ' An existing record is updated in place. When none exists, a new one is saved
                ' with only PostDeletePeriod taken from the request.
                Dim rs As AdvancedSetting = OfficeWallRepository.FindAdvancedSetting
                If rs Is Nothing Then
                    rs = New AdvancedSetting
                End If
                rs.PostDeletePeriod = Convert.ToInt16(Request("postdeleteperiod"))
                WriteContent(jsSerializer.Serialize(OfficeWallRepository.CreateAdvancedSetting(rs)))
            Case "advancedsetting"
                WriteContent(jsSerializer.Serialize(OfficeWallRepository.GetAdvancedSetting))

            Case "postlist"
                'POSTS AND COMMENT
                Dim totalRow As Integer
                ' totalRow is handed to GetAllPost, and its value afterwards is returned as Total
                ' beside the rows. fuserkey, postid and the AFU or F type flags narrow the list.
                Dim list = OfficeWallRepository.GetAllPost(_ukey, _uname, _isAdmin, _pageIndex, _pageSize, totalRow, fUserKey, postID, _isFavUserPost, _isFlagPost)
                WriteContent(jsSerializer.Serialize(New With {.Total = totalRow, .Data = list}))
            Case "postdetail"
                WriteContent(jsSerializer.Serialize(OfficeWallRepository.GetPost(postID, _ukey, _isAdmin)))
            Case "commentlist"
                WriteContent(jsSerializer.Serialize(OfficeWallRepository.GetAllComment(_ukey, _isAdmin)))
            Case "latestpostlist"
                WriteContent(jsSerializer.Serialize(OfficeWallRepository.GetLatestPosts(_ukey, _isAdmin)))
            Case "latestcommentlist"
                WriteContent(jsSerializer.Serialize(OfficeWallRepository.GetLatestComments(_ukey, _isAdmin)))
                'USER
            Case "userlist"
                Dim list = OfficeWallRepository.GetSettings(Session(OfficeWallSessionKey), _ukey)
                ' PageIndex and Total are fixed values, and the whole list goes in Data.
                WriteContent(jsSerializer.Serialize(New With {.PageIndex = 1, .Total = 0, .Data = list}))
            Case "createsetting"
                ' Requires admin plus a non-empty username and userkey, otherwise nothing is
                ' written. An existing Setting for that userkey is updated, or else a new one is
                ' created.
                If _isAdmin And (Not String.IsNullOrEmpty(Request("username")) And Not String.IsNullOrEmpty(Request("userkey"))) Then
                    Dim setting = OfficeWallRepository.FindSetting(Request("userkey"))
                    If setting Is Nothing Then
                        setting = New Setting
                    End If
                    setting.Username = Request("username")
                    setting.UserKey = Request("userkey")
                    ' The ispost and iscomment strings are converted implicitly to Boolean. Text
                    ' such as True, false or 1 converts, while other text throws.
                    setting.IsPost = Request("ispost")
                    setting.IsComment = Request("iscomment")

                    OfficeWallRepository.SaveSetting(setting)
                    WriteContent("true")
                End If
            Case "getpostcount"
                ' Type F counts flagged posts instead. lpid is passed straight through to the
                ' count methods.
                If _objectType = "F" Then
                    WriteContent(OfficeWallRepository.GetFlagPostCount(_ukey, Request("lpid")))
                Else
                    WriteContent(OfficeWallRepository.GetPostCount(_ukey, Request("lpid"), fUserKey, postID, _isFavUserPost))
                End If
            Case "getflagpostcount"
                WriteContent(OfficeWallRepository.GetFlagPostCount(_ukey))
            Case "favuserpostcount"
                ' The count is read before SaveFavUserPostDate updates the user's date, so the
                ' reply reflects the state before this call.
                Dim count As Int16 = OfficeWallRepository.GetFavUserPostCount(_ukey)
                OfficeWallRepository.SaveFavUserPostDate(_ukey, _uname)
                WriteContent(count)
            Case "savefavuserviewpostdate"
                WriteContent(OfficeWallRepository.SaveFavUserPostDate(_ukey, _uname))
        End Select
    End Sub
#End Region

#Region "File"
    ''' <summary>
    ''' Copies an upload from Files/Temp into Files/Post under its new name, writes a thumbnail of
    ''' the same name into Files/Post/Thumb, then deletes the temp file. Path.GetFileName strips any
    ''' directory part of the source, so only files directly in Files/Temp are read.
    ''' </summary>
    Private Sub MoveFile(ByVal sourceFName As String, ByVal destFname As String)
        Dim temppath As String = Context.Server.MapPath("./Files/Temp")
        Dim savingpath As String = Context.Server.MapPath("./Files/Post")
        Dim savingThumbpath As String = Context.Server.MapPath("./Files/Post/Thumb")

        ' Both target folders are created on demand, before any copy or resize writes into them.
        If Not Directory.Exists(savingpath) Then
            Directory.CreateDirectory(savingpath)
        End If

        If Not Directory.Exists(savingThumbpath) Then
            Directory.CreateDirectory(savingThumbpath)
        End If

        temppath = Path.Combine(temppath, Path.GetFileName(sourceFName))
        savingpath = Path.Combine(savingpath, destFname)
        savingThumbpath = Path.Combine(savingThumbpath, destFname)

        ' When the temp file is absent, nothing is copied or deleted. File.Copy is called without
        ' overwrite, so an existing destination name throws.
        If File.Exists(temppath) Then
            File.Copy(temppath, savingpath)
            ' The thumbnail is made from the temp file, so this must run before File.Delete
            ' removes it.
            ResizeImage.Resize(temppath, savingThumbpath, New System.Drawing.Size(400, 400), True)

            File.Delete(temppath)
        End If
    End Sub

    ''' <summary>
    ''' Removes a post's full-size image and its thumbnail. An empty or null name returns at once,
    ''' and files already gone are skipped.
    ''' </summary>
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

    ''' <summary>
    ''' Writes the reply and ends the response. For the listed list modes, when the session has a
    ''' user name, SaveViewHistory runs first, so view history is recorded only on those reads.
    ''' </summary>
    Private Sub WriteContent(ByVal message As String)
        Dim _uname As String = Session(OfficeWallUserNameKey)
        Dim _ukey As String = Session(OfficeWallUserKey)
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

    ''' <summary>
    ''' Turns spaces into '+' and an escaped '\/' into '/'. Form decoding turns an unescaped '+'
    ''' into a space, which this reverses. Example: 'ab c\/d' becomes 'ab+c/d'.
    ''' </summary>
    Private Function ReplaceKey(ByVal ukey As String) As String
        Return ukey.Replace(" ", "+").Replace("\/", "/")
    End Function
End Class
