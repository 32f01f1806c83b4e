Imports System.Data.Entity
Partial Public Class OfficeWallRepository
    Implements IOfficeWallRepository


#Region " Get method"
    ''' <summary>
    ''' Each filter below narrows the same query, so any filters passed together combine: a post
    ''' must meet all of them.
    ''' </summary>
    Public Function GetAllPost(ByVal currentUserKey As String, ByVal userName As String, _
        ByVal isAdmin As Boolean, _
        ByVal pageIndex As Integer, ByVal pageSize As Integer, _
        ByRef totalRows As Integer, Optional ByVal fUserKey As String = "", _
        Optional ByVal postID As Integer = 0, _
        Optional ByVal isFavUserPost As Boolean = False, Optional ByVal isFlagPost As Boolean = False) As Object Implements IOfficeWallRepository.GetAllPost
        Using _identityDb As OfficeWallEntities = New OfficeWallEntities
            Dim postQry As IQueryable(Of Post) = _identityDb.Posts
            ' An empty or Nothing fUserKey applies no author filter, and a postID of zero or less
            ' applies no post filter.
            If Not String.IsNullOrEmpty(fUserKey) Then 'filter by UserKey 
                postQry = postQry.Where(Function(p) p.UserKey = fUserKey)
            End If

            If postID > 0 Then ' view detail post
                postQry = postQry.Where(Function(p) p.PostID = postID)
            End If

            If isFavUserPost Then ' filter by UserKey
                ' Keeps only posts whose author appears as a FriendUserKey in the current user's
                ' UserFriends rows.
                postQry = (From p In postQry
                           Join f In _identityDb.UserFriends
                               On p.UserKey Equals f.FriendUserKey
                           Where f.UserKey = currentUserKey
                           Select p)
            End If

            If isFlagPost Then
                postQry = (From p In postQry
                           Join f In _identityDb.Flags
                               On p.PostID Equals f.PostID
                           Where f.UserKey = currentUserKey
                           Select p)
            End If

            Return GetPostQuery(_identityDb, postQry, currentUserKey, isAdmin, _
                                pageIndex, pageSize, totalRows)
        End Using
    End Function
    Public Function GetPost(ByVal postID As Integer, ByVal currentUserKey As String, _
        ByVal isAdmin As Boolean) As Object Implements IOfficeWallRepository.GetPost
        Using _identityDb As OfficeWallEntities = New OfficeWallEntities
            Dim postQry = _identityDb.Posts.Where(Function(p) p.PostID = postID)
            Return GetPostQuery(_identityDb, postQry, currentUserKey, isAdmin)
        End Using
    End Function

    Public Function GetAllComment(ByVal currentUserKey As String, ByVal isAdmin As Boolean) As Object Implements IOfficeWallRepository.GetAllComment
        Using _identityDb As OfficeWallEntities = New OfficeWallEntities
            ' Take(10) applies across all comments ordered by CommentID, not ten per post.
            Dim commentQry = _identityDb.Comments.Select(Function(c) New With {
                                                             c.PostID, c.UserKey, c.Username, c.DisplayName, c.CommentDate,
                                                             .CurDate = Now(),
                                                             .IsDelete = c.UserKey = currentUserKey Or isAdmin = True,
                                                             c.CommentID, c.Message
                                                             }).OrderBy(Function(c) c.CommentID).Take(10)
            ' ToArray runs the query here, while the context is still open inside the Using block.
            Return commentQry.ToArray()
        End Using
    End Function

    Public Function GetLatestPosts(ByVal currentUserKey As String, ByVal isAdmin As Boolean) As Object Implements IOfficeWallRepository.GetLatestPosts
        Using _identityDb As OfficeWallEntities = New OfficeWallEntities
            'Get latest view
            Dim latestView = New With {
                .LastView = _identityDb.ViewHistorys.Where(Function(h) h.UserKey = currentUserKey).Select(Function(h) h.LastViewDate).FirstOrDefault()}
            ' With no ViewHistory row, FirstOrDefault gives the default date, so posts since 1900
            ' are listed.
            If latestView.LastView.Year <= 1900 Then
                latestView.LastView = Convert.ToDateTime("01/01/1900")
            End If
            ' Reaches one minute back, e.g. a last view at 10:05 lists posts after 10:04.
            latestView.LastView = DateAdd(DateInterval.Minute, -1, latestView.LastView)

            Dim postQry = _identityDb.Posts.Where(Function(u) u.PostDate > latestView.LastView)

            Return GetPostQuery(_identityDb, postQry, currentUserKey, isAdmin)
        End Using
    End Function


#End Region

End Class
