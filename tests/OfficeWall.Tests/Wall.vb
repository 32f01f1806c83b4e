Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

''' <summary>
''' A browser session on the web host that run.sh starts, signed in as a user of stubs/OM/users.txt.
''' </summary>
Public Class Wall
    Public Const BaseUrl As String = "http://127.0.0.1:8080/"
    ''' <summary>
    ''' Climbs five directory levels from the test binaries' folder to the web project's src folder;
    ''' tests read stub files and uploaded files relative to it.
    ''' </summary>
    Public Shared ReadOnly WebRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../001_OfficeWall/src"))
    ''' <summary>
    ''' Holds the session cookie for this Wall. Every request made through SendBytes shares this
    ''' container, so once Login succeeds, later calls run as that user.
    ''' </summary>
    Public ReadOnly Cookies As New CookieContainer
    ''' <summary>
    ''' Overwritten by every response with its Location header, and set to Nothing when the response
    ''' has none, so it only reflects the last call.
    ''' </summary>
    Public Location As String
    Public ContentType As String

    ''' <summary>
    ''' When no password is given, it becomes the user name plus "123", e.g. "john" signs in with
    ''' "john123".
    ''' </summary>
    Public Shared Function SignIn(userName As String, Optional password As String = Nothing) As Wall
        Dim w As New Wall
        w.Login(userName, If(password, userName & "123"))
        Return w
    End Function

    ''' <summary>Posts the login form with its hidden fields and returns the page answered.</summary>
    Public Function Login(userName As String, password As String) As String
        ' Login first fetches the form and copies every hidden field whose name starts with "__",
        ' escaping its value because such values can contain characters like "+", "/" or "=". The
        ' user name and password are appended exactly as given.
        Dim fields = Regex.Matches(Send("Login.aspx"), "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""").Cast(Of Match)() _
            .Select(Function(m) m.Groups(1).Value & "=" & Uri.EscapeDataString(m.Groups(2).Value))
        Return Send("Login.aspx", String.Join("&", fields) & "&ctl00%24MainContent%24txtUserName=" & userName &
                    "&ctl00%24MainContent%24txtPassword=" & password & "&ctl00%24MainContent%24btnLogin=Sign+in")
    End Function

    ''' <summary>
    ''' A form of Nothing means a GET. Otherwise the form text is sent as a UTF-8 POST body of type
    ''' bodyType.
    ''' </summary>
    Public Function Send(page As String, Optional form As String = Nothing, Optional bodyType As String = "application/x-www-form-urlencoded") As String
        Return Text(SendBytes(page, If(form Is Nothing, Nothing, System.Text.Encoding.UTF8.GetBytes(form)), bodyType))
    End Function

    Public Function SendBytes(page As String, body As Byte(), Optional bodyType As String = "application/x-www-form-urlencoded") As Byte()
        Dim request = DirectCast(WebRequest.Create(BaseUrl & page), HttpWebRequest)
        request.CookieContainer = Cookies
        ' Redirects are not followed, so a sign-in or logout answers with the 302 itself. Its
        ' Location stays readable, and any cookie it sets is kept in Cookies.
        request.AllowAutoRedirect = False
        If body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = bodyType
            Using s = request.GetRequestStream() : s.Write(body, 0, body.Length) : End Using
        End If
        ' HttpWebRequest raises a WebException for error statuses, so only successful or redirect
        ' responses reach this point.
        Using response = DirectCast(request.GetResponse(), HttpWebResponse), answer As New MemoryStream
            Location = response.Headers("Location")
            ContentType = response.ContentType
            response.GetResponseStream().CopyTo(answer)
            Return answer.ToArray()
        End Using
    End Function

    ''' <summary>AjaxRequest.aspx with mode and the request values in query (already encoded).</summary>
    Public Function Ajax(mode As String, Optional query As String = "") As String
        ' The "&" is always appended, so an empty query yields e.g.
        ' "AjaxRequest.aspx?mode=postlist&".
        Return Send("AjaxRequest.aspx?mode=" & mode & "&" & query)
    End Function

    ''' <summary>createpost as the wall sends it; returns the new PostID.</summary>
    Public Function CreatePost(Optional query As String = "Title=T&Message=M") As Integer
        ' The answer is expected to be a JSON object; its "PostID" entry is converted to Integer.
        Return Json("createpost", query)("PostID")
    End Function

    Public Function Json(mode As String, Optional query As String = "") As Object
        ' JavaScriptSerializer maps JSON objects to dictionaries and JSON arrays to object arrays,
        ' which is the shape Ids accepts.
        Return New JavaScriptSerializer().DeserializeObject(Ajax(mode, query))
    End Function

    Public Shared Function Text(bytes As Byte()) As String
        Return System.Text.Encoding.UTF8.GetString(bytes)
    End Function

    ''' <summary>Sends a file as multipart form data, as the wall's upload control does.</summary>
    Public Function Upload(fileName As String, content As Byte()) As String
        ' A fresh GUID in the boundary keeps it from turning up inside the uploaded bytes.
        Dim boundary = "----wall" & Guid.NewGuid().ToString("N")
        Dim head = System.Text.Encoding.UTF8.GetBytes("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""" & fileName & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
        Dim tail = System.Text.Encoding.UTF8.GetBytes(vbCrLf & "--" & boundary & "--" & vbCrLf)
        ' The body is the part header, then the raw file bytes, then the closing boundary.
        Return Text(SendBytes("Upload.aspx", head.Concat(content).Concat(tail).ToArray(), "multipart/form-data; boundary=" & boundary))
    End Function
End Class

''' <summary>Rows written through the repository, as the pages write them.</summary>
Public Module Data
    Public ReadOnly Repo As New OfficeWallRepository
    ''' <summary>
    ''' JohnKey contains "+", so URLs must carry it as "%2B".
    ''' </summary>
    Public Const AdminKey As String = "adm0001", JohnKey As String = "usr+0002", MaryKey As String = "usr0003"
    ''' <summary>
    ''' These three sessions are signed in while the module is initialised, so the web host must
    ''' already be running before any Data member is used.
    ''' </summary>
    Public ReadOnly Admin As Wall = Wall.SignIn("admin"), John As Wall = Wall.SignIn("john"), Mary As Wall = Wall.SignIn("mary")

    Public Sub SetRights(userKey As String, isPost As Boolean, isComment As Boolean)
        ' An existing setting is updated in place. Otherwise a new one is created that uses the
        ' key as its user name.
        Dim setting = If(Repo.FindSetting(userKey), New Setting With {.UserKey = userKey, .Username = userKey})
        setting.IsPost = isPost
        setting.IsComment = isComment
        Repo.SaveSetting(setting)
    End Sub

    ''' <summary>
    ''' Encodes a blank bitmap of the given size, e.g. Jpeg(2, 1) gives a 2×1 JPEG.
    ''' </summary>
    Public Function Jpeg(width As Integer, height As Integer) As Byte()
        Using picture As New Drawing.Bitmap(width, height), stream As New MemoryStream
            picture.Save(stream, Drawing.Imaging.ImageFormat.Jpeg)
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Comment and like IDs default to 0, so leaving them out matches only rows whose CommentID and
    ''' LikeID are 0.
    ''' </summary>
    Public Function Notified(toUserKey As String, postID As Integer, Optional commentID As Integer = 0, Optional likeID As Integer = 0) As Boolean
        Using db As New OfficeWallEntities
            Return db.Notifications.Any(Function(n) n.ToUserKey = toUserKey And n.PostID = postID And n.CommentID = commentID And n.LikeID = likeID)
        End Using
    End Function

    Public Function NewKey() As String
        ' "k" plus 20 hex digits makes a 21-character key that is new on each call, so tests do
        ' not share rows.
        Return "k" & Guid.NewGuid().ToString("N").Substring(0, 20)
    End Function

    Public Function NewPost(userKey As String, Optional postDate As Date? = Nothing) As Post
        Dim p As New Post With {.UserKey = userKey, .Username = userKey, .DisplayName = "D" & userKey, .Title = "T", .Message = "M"}
        ' PostDate is set only when a date is passed; otherwise it keeps whatever default Post
        ' gives it.
        If postDate.HasValue Then p.PostDate = postDate.Value
        Repo.CreatePost(p)
        Return p
    End Function

    Public Function NewComment(postID As Integer, userKey As String, Optional commentDate As Date? = Nothing) As Comment
        Dim c As New Comment With {.PostID = postID, .UserKey = userKey, .Username = userKey, .DisplayName = "D" & userKey, .Message = "C"}
        If commentDate.HasValue Then c.CommentDate = commentDate.Value
        Repo.CreateComment(c)
        Return c
    End Function

    Public Function NewLike(postID As Integer, userKey As String, Optional commentID As Integer? = Nothing) As PostLike
        Dim l As New PostLike With {.PostID = postID, .CommentID = commentID, .UserKey = userKey, .Username = userKey, .DisplayName = "D" & userKey}
        Repo.CreatePostLike(l)
        Return l
    End Function

    Public Function NewNotification(postID As Integer, toUserKey As String, Optional isViewed As Boolean = False, Optional isRead As Boolean = False, Optional notificationDate As Date? = Nothing) As Notification
        ' When no date is given, the notification is stamped with Now. The sender is always
        ' "sender".
        Dim n As New Notification With {.PostID = postID, .ToUserKey = toUserKey, .UserKey = "sender", .DisplayName = "Sender", .IsViewed = isViewed, .IsRead = isRead, .NotificationDate = If(notificationDate, Now)}
        Repo.CreateNotification(n)
        Return n
    End Function

    Public Function Ids(list As Object) As Integer()
        ' Accepts deserialized JSON (dictionaries) or objects with a PostID member, e.g.
        ' [{"PostID":5},{"PostID":7}] gives {5, 7}.
        Return DirectCast(list, IEnumerable).Cast(Of Object)().Select(Function(o) CInt(If(TypeOf o Is IDictionary, o("PostID"), o.PostID))).ToArray()
    End Function
End Module
