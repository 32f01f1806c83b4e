' Reads a user's notifications, counts the unviewed ones, and saves or loads the advanced setting
' record. Both notification reads share one private query, and the count repeats its inner join to
' Posts, so notifications without a matching post are never returned or counted. Each method opens
' and disposes its own context.
Imports System.Data.Entity

Partial Public Class OfficeWallRepository
    Implements IOfficeWallRepository

    ''' <summary>
    ''' "Latest" means unviewed only, not the single newest notification.
    ''' </summary>
    Public Function GetLatestNotification(currentUserKey As String) As Object Implements IOfficeWallRepository.GetLatestNotification
        Return GetNotification(currentUserKey, True)
    End Function

    Public Function GetNotification(currentUserKey As String) As Object Implements IOfficeWallRepository.GetNotification
        Return GetNotification(currentUserKey, False)
    End Function

    ''' <summary>
    ''' The user's notifications, oldest first; unviewedOnly leaves out those already viewed.
    ''' </summary>
    Private Function GetNotification(currentUserKey As String, unviewedOnly As Boolean) As Object
        Using Context As New OfficeWallEntities()
            ' The group join keeps notifications without a comment, giving Comment Nothing. Type
            ' marks CommentID 5 with LikeID 3 as "CL", with LikeID 0 as "C", and both zero as "A".
            ' A null IsRead becomes False.
            Dim query = From n In Context.Notifications
                        Join p In Context.Posts On n.PostID Equals p.PostID
                        Group Join c In Context.Comments On n.CommentID Equals c.CommentID Into postComment = Group
                        Where n.ToUserKey = currentUserKey And (Not unviewedOnly Or n.IsViewed = False)
                        Select n.NotificationID, n.PostID, n.UserKey, p.Title, Comment = postComment.Select(Function(c) c.Message).FirstOrDefault, n.DisplayName,
                               IsRead = If(n.IsRead Is Nothing, False, n.IsRead),
                               [Type] = If(n.CommentID > 0 And n.LikeID > 0, "CL", If(n.CommentID > 0, "C", If(n.LikeID > 0, "L", "A"))),
                               n.NotificationDate,
                               CurDate = Now()
                        Order By NotificationDate
            ' ToArray runs the query before the context is disposed.
            Return query.ToArray
        End Using
    End Function

    ''' <summary>
    ''' Same join and unviewed filter as GetLatestNotification, so this equals that array's length.
    ''' </summary>
    Public Function GetNotificationCount(currentUserKey As String) As Integer Implements IOfficeWallRepository.GetNotificationCount
        Using Context As New OfficeWallEntities()
            Dim query = From n In Context.Notifications
                        Join p In Context.Posts On n.PostID Equals p.PostID
                        Where n.ToUserKey = currentUserKey And n.IsViewed = False
                        Select n.NotificationID
            Return query.Count

        End Using
    End Function

    Public Function CreateAdvancedSetting(aSetting As AdvancedSetting) As Boolean Implements IOfficeWallRepository.CreateAdvancedSetting
        ' Saving is left to the setting object, and its result is returned as is.
        Return aSetting.Save()
    End Function

    Public Function FindAdvancedSetting() As AdvancedSetting Implements IOfficeWallRepository.FindAdvancedSetting
        Using Context As New OfficeWallEntities
            ' With no ordering, any one row may come back, or Nothing when the table is empty.
            Return Context.AdvancedSettings.FirstOrDefault
        End Using
    End Function
End Class
