' Marks notifications as read or viewed and prunes old or comment-linked ones in the wall
' repository. Each method opens its own OfficeWallEntities context, which is disposed when the
' method ends. The read-marking overloads change flags and persist them through each entity's Save
' call, returning True whenever they finish. The deletion overloads remove matching rows from the
' context and return the SaveChanges count, which Option Strict Off converts to True when any
' entry was written and False when none was.
Option Infer On
Option Strict Off

Imports OM

Imports System.Linq.Expressions
Imports System.Data.Entity
Imports System.Web

Partial Public Class OfficeWallRepository : Implements IOfficeWallRepository


#Region " Notification"

    Public Function UpdateNotification(ByVal notificationID As Integer) As Boolean Implements IOfficeWallRepository.UpdateNotification

        Using context As New OfficeWallEntities
            ' An unknown ID is skipped silently, so the caller still gets True.
            Dim notification = context.Notifications.FirstOrDefault(Function(n) n.NotificationID = notificationID)
            If notification IsNot Nothing Then
                notification.IsRead = True
                notification.Save()
            End If
        End Using

        Return True
    End Function


    Public Function UpdateNotification(ByVal currentUserKey As String) As Boolean Implements IOfficeWallRepository.UpdateNotification

        Using context As New OfficeWallEntities
            ' Selects the user's notifications that are either unviewed or unread. ToList loads
            ' them before the loop changes their flags.
            Dim notifications = context.Notifications.Where(Function(n) n.ToUserKey = currentUserKey And ( _
                  n.IsViewed = False Or n.IsRead = False)).ToList()

            For Each notification In notifications
                If notification IsNot Nothing Then
                    notification.IsViewed = True
                    notification.IsRead = True
                    notification.Save()
                End If
            Next
        End Using

        Return True
    End Function

    Public Function DeleteNotification(ByVal currentUserKey As String) As Boolean Implements IOfficeWallRepository.DeleteNotification
        Using context As New OfficeWallEntities

            Dim notifications = context.Notifications.Where(Function(n) n.ToUserKey = currentUserKey And n.IsRead = True).ToList()

            ' The count is kept before notifications is replaced by the oldest subset, so Take
            ' still works from the full number of read notifications.
            Dim notificationCount = notifications.Count

            ' Deletes the oldest read notifications so only the newest ten stay. For example, 14
            ' read notifications means the 4 earliest by NotificationDate are removed.
            If notifications.Count > 10 Then
                notifications = (From c In notifications
                               Order By c.NotificationDate
                               Take notificationCount - 10).ToList()
                For Each notification In notifications
                    If notification IsNot Nothing Then
                        context.Notifications.Remove(notification)
                    End If
                Next

            End If

            ' With ten or fewer read notifications nothing is removed, SaveChanges writes zero
            ' entries, and the result converts to False.
            Return context.SaveChanges()
        End Using
    End Function

    Public Function DeleteNotification(ByVal commentID As Integer, ByVal likeID As Integer) As Boolean Implements IOfficeWallRepository.DeleteNotification
        Using context As New OfficeWallEntities
            ' This query has not run yet. The optional LikeID filter is added to it before ToList
            ' executes it.
            Dim notifications = context.Notifications.Where(Function(n) n.CommentID = commentID)
            Dim notificationList As List(Of Notification)

            ' A likeID of zero or less deletes every notification for the comment. A positive
            ' value removes only those tied to that like.
            If likeID > 0 Then
                notificationList = notifications.Where(Function(n) n.LikeID = likeID).ToList()
            Else
                notificationList = notifications.ToList()
            End If

            If notificationList IsNot Nothing Then
                For Each notification In notificationList
                    If notification IsNot Nothing Then
                        context.Notifications.Remove(notification)
                    End If
                Next
            End If


            ' Returns False when no notification matched, because zero written entries converts to
            ' False.
            Return context.SaveChanges()
        End Using
    End Function

#End Region
End Class
