''' <summary>
''' Declares saving a Comment; CommentService inserts it when CommentID is 0 and otherwise updates
''' it, opening its own context for each call.
''' </summary>
Public Interface ICommentService

    Function SaveComment(comment As Comment) As Boolean


End Interface
Public Class CommentService
    Implements ICommentService
    Public Function SaveComment(comment As Comment) As Boolean Implements ICommentService.SaveComment
        Using dba As New OfficeWallEntities()
            If comment.CommentID = 0 Then
                dba.Comments.Add(comment)
            Else
                ' Modified marks every column as changed, so the passed object must carry all
                ' current values.
                dba.Entry(comment).State = System.Data.EntityState.Modified
            End If

            Return dba.SaveChanges()
        End Using
    End Function
End Class
