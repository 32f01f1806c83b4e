''' <summary>
''' Describes an event for the user in ToUserKey, raised by the user in UserKey against a post,
''' comment or like. It saves one or many notifications through a notification service that is
''' created lazily unless one is assigned.
''' </summary>
Public Class Notification

#Region "Persistent Properties"

    Public Property NotificationID As Integer
    Public Property PostID As Integer
    Public Property CommentID As Integer
    ''' <summary>
    ''' will store likeid
    ''' </summary>
    Public Property LikeID As Integer

    Public Property ToUserKey As String
    Public Property UserKey As String
    Public Property DisplayName As String
    ''' <summary>
    ''' New notifications start dated now, unviewed and unread; these fields are nullable, so stored
    ''' rows may lack them.
    ''' </summary>
    Public Property NotificationDate As DateTime? = Now
    Public Property IsViewed As Boolean? = False
    Public Property IsRead As Boolean? = False
    Public Property Type As String = String.Empty
#End Region

#Region "Navigation Properties"

    Public Property Post As Post

#End Region

#Region "Services"

    Dim _NotificationService As INotificationService

    Public Property NotificationService() As INotificationService
        Get
            If _NotificationService Is Nothing Then
                _NotificationService = New NotificationService
            End If
            Return _NotificationService
        End Get
        Set(ByVal value As INotificationService)
            _NotificationService = value
        End Set
    End Property

#End Region

#Region "Methods"

    Public Function Save() As Boolean
        Return Me.NotificationService.SaveNotification(Me)
    End Function

    ''' <summary>
    ''' Only the given list goes to the service; this instance's own values are not added to it.
    ''' </summary>
    Public Function SaveAll(ByVal notifications As List(Of Notification)) As Boolean
        Return Me.NotificationService.SaveNotification(notifications)
    End Function

#End Region

End Class
