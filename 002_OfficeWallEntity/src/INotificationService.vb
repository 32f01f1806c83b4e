''' <summary>
''' Saves notifications one at a time or in a batch. Both overloads treat NotificationID 0 as a new
''' row and any other ID as an update of an existing row.
''' </summary>
Public Interface INotificationService

    Function SaveNotification(notification As Notification) As Boolean
    Function SaveNotification(notifications As List(Of Notification)) As Boolean

End Interface

Public Class NotificationService
    Implements INotificationService
    Public Function SaveNotification(notification As Notification) As Boolean Implements INotificationService.SaveNotification
        Using dba As New OfficeWallEntities()
            If notification.NotificationID = 0 Then
                dba.Notifications.Add(notification)
            Else
                dba.Entry(notification).State = System.Data.EntityState.Modified
            End If
            Return dba.SaveChanges()
        End Using
    End Function

    Public Function SaveNotification(notifications As List(Of Notification)) As Boolean Implements INotificationService.SaveNotification
        Using dba As New OfficeWallEntities()
            ' All items share one context, so a single SaveChanges commits them together; an empty
            ' list writes nothing and returns False.
            For Each notification As Notification In notifications
                If notification.NotificationID = 0 Then
                    dba.Notifications.Add(notification)
                Else
                    dba.Entry(notification).State = System.Data.EntityState.Modified
                End If
            Next
            ' For example, three new notifications give a count of 3, which converts to True; a
            ' Nothing list fails in the For Each before any save.
            Return dba.SaveChanges()
        End Using
    End Function
End Class
