' Records a user's last view timestamps and saves them through an IViewHistoryService, which is
' built as a ViewHistoryService on first read unless one was assigned.
Imports OM.DAL
Imports OM.Service

Public Class ViewHistory
    Public Property ViewHistoryID As Integer

    Public Property Username As String

    Public Property UserKey As String

    Public Property LastViewDate As DateTime = Now

    ''' <summary>
    ''' Nullable, yet it starts at the construction time, so it is empty only if a caller sets it to
    ''' Nothing.
    ''' </summary>
    Public Property LastViewFavUserPostDate As DateTime? = Now

    Private _ViewHistoryService As IViewHistoryService
    Public Property ViewHistoryservice As IViewHistoryService
        Get
            If _ViewHistoryService Is Nothing Then
                _ViewHistoryService = New ViewHistoryService
            End If

            Return _ViewHistoryService
        End Get
        Set(ByVal Value As IViewHistoryService)
            _ViewHistoryService = Value
        End Set
    End Property

    Public Function Save() As Boolean
        Return Me.ViewHistoryservice.SaveViewHistory(Me)
    End Function
End Class
