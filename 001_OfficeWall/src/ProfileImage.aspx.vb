' Sends a user's profile picture to the browser. Photo bytes for the requested userkey are fetched
' through a memory cache and decoded. When none are found, a gender-based GIF from the images
' folder is sent instead. GetUser and GetUserPhoto each wrap an OM.LSPro call in
' MemoryCacheManager.Get, keyed by userkey.
Imports System.Drawing
Imports OfficeWall.Entity

Public Class ProfileImage
    Inherits OfficeWallWebPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim img As Image = Nothing

        'Dim image-format of the saved image file from the byte array....
        Dim convertType As System.Drawing.Imaging.ImageFormat = System.Drawing.Imaging.ImageFormat.Jpeg

        Dim hasPhoto As Boolean
        Dim contentType As String = "image/jpeg"
        '從客戶端檢索來的 byte 陣列。
        If Not String.IsNullOrEmpty(Session(OfficeWallSessionKey)) AndAlso Not String.IsNullOrEmpty(Request("userkey")) Then
            Dim photo = GetUserPhoto(Session(OfficeWallSessionKey), Request("userkey"))

            '將記憶體流轉換到圖像
            If photo IsNot Nothing Then
                img = Image.FromStream(New IO.MemoryStream(photo))
                hasPhoto = True
            End If
        End If
        If Not hasPhoto Then

            Dim omUser = GetUser(Session(OfficeWallSessionKey), Request("userkey"))
            ' The default is male_big.gif unless the user is found and is female.
            Dim PicName = "male_big.gif"
            If omUser IsNot Nothing Then
                If omUser.Gender = OM.Gender.Female Then
                    PicName = "female_big.gif"
                End If
            End If
            Dim NoUserPhotoFilename = IO.Path.Combine(Server.MapPath("."), String.Format("images/{0}", PicName))
            ' If the fallback file is missing, nothing is written and the response body stays
            ' empty, and img is never used while still Nothing.
            If Not IO.File.Exists(NoUserPhotoFilename) Then Exit Sub

            convertType = Imaging.ImageFormat.Gif
            contentType = "image/gif"
            img = Image.FromFile(NoUserPhotoFilename)
        End If


        ' Save re-encodes the image, so a stored photo is always sent as JPEG whatever format its
        ' bytes held.
        img.Save(Response.OutputStream, convertType)
        Response.ContentType = contentType
        img.Dispose()

    End Sub

    Private Function GetUser(ByVal accessToken As String, ByVal userkey As String) As OM.User

        ' The key depends only on userkey, not on the access token.
        Dim cacheKey As String = String.Format("OMUser_{0}", userkey)
        Dim cacheManager = New Entity.MemoryCacheManager
        Return cacheManager.Get(cacheKey, Function() OM.LSPro.GetUser(accessToken, userkey))

    End Function

    Private Function GetUserPhoto(accessToken As String, userkey As String) As Byte()
        Dim cacheKey As String = String.Format("OMUserPhoto_{0}", userkey)
        Dim cacheManager = New Entity.MemoryCacheManager
        Return cacheManager.Get(cacheKey, Function() OM.LSPro.GetUserPhoto(accessToken, userkey))

    End Function

    ''' <summary>
    ''' FileMode.Create replaces any existing file at FilePath; null data writes nothing.
    ''' </summary>
    Public Sub ConvertBytesToImageFile(ImageData As Byte(), FilePath As String)
        ' Handle nulls
        If ImageData Is Nothing Then
            Exit Sub
        End If

        Using fs As New System.IO.FileStream(FilePath, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            Using bw As New System.IO.BinaryWriter(fs)
                bw.Write(ImageData)
                bw.Flush()
                fs.Dispose()
            End Using
        End Using
    End Sub

End Class
