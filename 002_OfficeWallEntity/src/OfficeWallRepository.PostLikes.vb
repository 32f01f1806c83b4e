' Likes on posts and on comments are looked up, removed or listed here, with each call opening its
' own OfficeWallEntities context and disposing it in a Finally block, so calls share no state.
' Every method selects by postID, then narrows by commentID: a value above zero targets the like
' on that comment, while zero or less targets the like on the post itself, stored with a null
' CommentID.
Imports System.Data.Entity
Imports System.Data.Entity.Validation
Imports OM.LSPro
Imports System.Linq.Expressions
Imports System.Linq
Imports System.Collections.Generic
Imports System.Web
Imports System.Data.Entity.Infrastructure

Partial Public Class OfficeWallRepository
    Implements IOfficeWallRepository

#Region " Post Like "

    Public Function DeletePostLike(postID As Integer, commentID As Integer, userKey As String) As Boolean Implements IOfficeWallRepository.DeletePostLike
        Dim dbContext = New OfficeWallEntities

        Try
            Dim query = dbContext.PostLikes _
                        .Where(Function(p) p.PostID = postID And p.UserKey = userKey)

            ' Without the null branch, a post-level delete could also match a like on one of the
            ' post's comments.
            If commentID > 0 Then
                query = query.Where(Function(l) l.CommentID = commentID)
            Else
                query = query.Where(Function(l) l.CommentID Is Nothing)
            End If

            ' Only the first matching like is removed, even if the same user has several for this
            ' target.
            Dim obj = query.FirstOrDefault()

            If obj IsNot Nothing Then
                dbContext.PostLikes.Remove(obj)
            End If

            ' SaveChanges returns how many entries were written, so this is False when no matching
            ' like existed and nothing was removed.
            Return dbContext.SaveChanges <> 0

        Finally
            If dbContext IsNot Nothing Then dbContext.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' The like is returned after its context has been disposed, so the caller gets an entity that
    ''' is no longer tracked.
    ''' </summary>
    Public Function FindPostLike(postID As Integer, commentID As Integer, userKey As String) As PostLike Implements IOfficeWallRepository.FindPostLike
        Dim dbContext = New OfficeWallEntities

        Try
            Dim query = dbContext.PostLikes _
                         .Where(Function(p) p.PostID = postID And p.UserKey = userKey)

            If commentID > 0 Then
                query = query.Where(Function(l) l.CommentID = commentID)
            Else
                query = query.Where(Function(l) l.CommentID Is Nothing)
            End If

            Return query.FirstOrDefault()

        Finally
            If dbContext IsNot Nothing Then dbContext.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Builds a list where the current user's likes come first, shown as "You" with IsMe 1,
    ''' followed by everyone else's with IsMe 0, newest first. For example, if the user liked once
    ''' and others have LikeIDs 7 and 9, the order is mine, 9, 7.
    ''' </summary>
    Public Function GetPostLike(currentUserKey As String, postID As Integer, commentID As Integer) As Object Implements IOfficeWallRepository.GetPostLike
        Dim dbContext = New OfficeWallEntities

        Try
            Dim likes = dbContext.PostLikes _
                         .Where(Function(l) l.PostID = postID)

            If commentID > 0 Then
                likes = likes.Where(Function(l) l.CommentID = commentID)
            Else
                likes = likes.Where(Function(l) l.CommentID Is Nothing)
            End If

            Dim query = likes _
                         .Where(Function(l) l.UserKey = currentUserKey) _
                         .Select(Function(l) New With {
                                                        .LikeID = l.LikeID _
                                                       , .PostID = l.PostID _
                                                       , .CommentID = l.CommentID _
                                                       , .UserKey = l.UserKey _
                                                       , .Username = l.Username _
                                                       , .DisplayName = "You" _
                                                       , .IsMe = 1
                                   }) _
                         .ToArray()

            ' The descending LikeID order assumes higher IDs are newer likes; the current user's
            ' likes are left unsorted.
            Dim query2 = likes _
                          .Where(Function(l) l.UserKey <> currentUserKey) _
                          .Select(Function(l) New With {
                                                         .LikeID = l.LikeID _
                                                        , .PostID = l.PostID _
                                                        , .CommentID = l.CommentID _
                                                        , .UserKey = l.UserKey _
                                                        , .Username = l.Username _
                                                        , .DisplayName = l.DisplayName _
                                                        , .IsMe = 0
                                    }) _
                          .OrderByDescending(Function(l) l.LikeID) _
                          .ToArray()


            ' The bound is the last index, so two empty sets give a bound of -1 and an empty
            ' array.
            Dim result(query.Length + query2.Length - 1) As Object
            Array.Copy(query, result, query.Length)
            ' The second set is placed starting at index query.Length, directly after the current
            ' user's likes.
            Array.Copy(query2, 0, result, query.Length, query2.Length)

            Return result

        Finally
            If dbContext IsNot Nothing Then dbContext.Dispose()
        End Try
    End Function

#End Region


End Class
