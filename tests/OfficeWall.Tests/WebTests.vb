Imports System.Drawing
Imports System.IO

''' <summary>
''' The pages over HTTP against the web host that run.sh starts.
''' </summary>
Public Class WebTests

    <Fact>
    Public Sub SignInWithTheRightPasswordOpensASession()
        Dim w = Wall.SignIn("john")
        ' A successful sign-in answers with a redirect back to the login page, visible because
        ' redirects are not followed.
        Assert.Equal("/Login.aspx", w.Location)
        Assert.Contains("Signed in as john", w.Send("Login.aspx"))
        Assert.True(IsNumeric(w.Ajax("notificationcount")))
    End Sub

    <Fact>
    Public Sub SignInWithAWrongPasswordOrAnEmptyFieldIsRefused()
        Dim w As New Wall
        Assert.Contains("The user name or password is wrong.", w.Login("john", "wrong"))
        ' A refused sign-in answers with the page itself, so there is no Location.
        Assert.Null(w.Location)
        Assert.Contains("Enter your user name and password.", w.Login("john", ""))
        ' Failed attempts leave no session behind.
        Assert.Equal("SESSION EXPIRED", w.Ajax("notificationcount"))
    End Sub

    <Fact>
    Public Sub AjaxRequestWithoutASessionAnswersSessionExpired()
        Assert.Equal("SESSION EXPIRED", New Wall().Ajax("postlist"))
    End Sub

    <Fact>
    Public Sub LogoutEndsTheSessionAndRedirectsToLogin()
        Dim w = Wall.SignIn("mary")
        w.Send("Logout.aspx")
        Assert.Equal("/Login.aspx", w.Location)
        Assert.Equal("SESSION EXPIRED", w.Ajax("notificationcount"))
        Assert.DoesNotContain("Signed in as", w.Send("Login.aspx"))
    End Sub

    <Fact>
    Public Sub SchdulerDeletesOnlyPostsOlderThanTheAdvancedSettingsPeriod()
        Using db As New OfficeWallEntities
            ' With no AdvancedSetting rows, the scheduler uses its default period. The asserts
            ' below hold only if that period lies between 80 and 100 days.
            db.Database.ExecuteSqlCommand("DELETE FROM AdvancedSetting")
        End Using
        Dim author = NewKey()
        Dim p100 = NewPost(author, Now.AddDays(-100)), p80 = NewPost(author, Now.AddDays(-80)), p10 = NewPost(author, Now.AddDays(-10))
        Assert.Equal("Done", New Wall().Send("Schduler.aspx"))
        Assert.Null(Repo.FindPost(p100.PostID))
        Assert.NotNull(Repo.FindPost(p80.PostID))

        ' A 30-day period removes the 80-day post and keeps the 10-day one.
        Repo.CreateAdvancedSetting(New AdvancedSetting With {.PostDeletePeriod = 30})
        Assert.Equal("Done", New Wall().Send("Schduler.aspx"))
        Assert.Null(Repo.FindPost(p80.PostID))
        Assert.NotNull(Repo.FindPost(p10.PostID))
    End Sub

    <Fact>
    Public Sub ProfileImageReturnsThePhotoOrTheGendersPlaceholder()
        Dim w = Wall.SignIn("mary")
        Assert.Equal(File.ReadAllBytes(Path.Combine(Wall.WebRoot, "../../stubs/OM/adm0001.jpg")), w.SendBytes("ProfileImage.aspx?userkey=adm0001", Nothing))
        Assert.Equal("image/jpeg", w.ContentType)
        ' Users without a photo get a GIF placeholder. Its width tells the genders apart: 2 pixels
        ' wide for the female user, 1 for the male.
        Using female = Image.FromStream(New MemoryStream(w.SendBytes("ProfileImage.aspx?userkey=usr0003", Nothing))),
              male = Image.FromStream(New MemoryStream(w.SendBytes("ProfileImage.aspx?userkey=usr%2B0002", Nothing)))
            Assert.Equal("image/gif", w.ContentType)
            Assert.Equal(2, female.Width)
            Assert.Equal(1, male.Width)
        End Using
    End Sub

    <Fact>
    Public Sub UploadKeepsThePostedFileInFilesTemp()
        Dim content = {CByte(1), CByte(2), CByte(3)}
        Dim name = Wall.SignIn("john").Upload("photo.png", content)
        Try
            Assert.EndsWith(".png", name)
            Assert.Equal(content, File.ReadAllBytes(Path.Combine(Wall.WebRoot, "Files/Temp", name)))
            ' Upload without a session is refused.
            Assert.Equal("SESSION EXPIRED", New Wall().Upload("photo.png", content))
        Finally
            ' Runs even when an assertion fails, so Files/Temp is left as it was.
            File.Delete(Path.Combine(Wall.WebRoot, "Files/Temp", name))
        End Try
    End Sub

End Class
