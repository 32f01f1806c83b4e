''' <summary>
''' Declares saving a Post; PostService inserts it when PostID is 0 and otherwise updates it, each
''' call in its own context.
''' </summary>
Public Interface IPostService

    Function SavePost(post As Post) As Boolean


End Interface


Public Class PostService
    Implements IPostService
    Public Function SavePost(post As Post) As Boolean Implements IPostService.SavePost
        Using dba As New OfficeWallEntities()
            If post.PostID = 0 Then
                dba.Posts.Add(post)
            Else
                ' The whole entity is written, so unset properties overwrite the stored values.
                dba.Entry(post).State = System.Data.EntityState.Modified
            End If

            Return dba.SaveChanges()
        End Using

    End Function
End Class
