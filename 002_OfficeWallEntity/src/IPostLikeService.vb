''' <summary>
''' Declares saving a PostLike; PostLikeService adds it when LikeID is 0 and otherwise attaches it
''' as modified.
''' </summary>
Public Interface IPostLikeService
	Function SavePostLike(PostLike As PostLike) As Boolean
End Interface
Public Class PostLikeService
	Implements IPostLikeService
	Public Function SavePostLike(postLike As PostLike) As Boolean Implements IPostLikeService.SavePostLike
		Using dba As New OfficeWallEntities()
			If postLike.LikeID = 0 Then
				dba.PostLikes.Add(postLike)
			Else
				dba.Entry(postLike).State = System.Data.EntityState.Modified
			End If
               ' The Integer row count becomes the Boolean result, and any nonzero count is True.
               Return dba.SaveChanges()
           End Using
       End Function
   End Class
