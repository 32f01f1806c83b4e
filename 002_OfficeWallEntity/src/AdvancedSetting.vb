''' <summary>
''' Holds a post deletion period for a setting record and saves itself through a service. The
''' service is created on first use unless one was assigned beforehand, and Save returns whatever
''' that service reports.
''' </summary>
Public Class AdvancedSetting

#Region "Persistent Properties"

    Public Property SettingID As Integer
    Public Property PostDeletePeriod As Integer

#End Region

#Region "Services"

    Dim _AdvancedSettingService As IAdvancedSettingService

    Public Property AdvancedSettingService() As IAdvancedSettingService
        Get
            If _AdvancedSettingService Is Nothing Then
                _AdvancedSettingService = New AdvancedSettingService
            End If
            Return _AdvancedSettingService
        End Get
        Set(ByVal value As IAdvancedSettingService)
            _AdvancedSettingService = value
        End Set
    End Property

#End Region

#Region "Methods"

    Public Function Save() As Boolean
        Return Me.AdvancedSettingService.SaveAdvancedSetting(Me)
    End Function

#End Region

End Class
