' Holds a user's two on/off flags and saves them through an ISettingService, which is built as a
' SettingService on first read when none was assigned.
Imports OM.Service
Imports OM.DAL

Public Class Setting
    Public Property SettingID As Integer

    Public Property Username As String

    Public Property UserKey As String

    Public Property IsComment As Boolean
    Public Property IsPost As Boolean


    Private _SettingService As ISettingService
    Public Property Settingservice As ISettingService
        Get
            If _SettingService Is Nothing Then
                _SettingService = New SettingService
            End If

            Return _SettingService
        End Get
        Set(ByVal Value As ISettingService)
            _SettingService = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns whatever SaveSetting reports; the object does no checking of its own before saving.
    ''' </summary>
    Public Function Save() As Boolean
        Return Me.Settingservice.SaveSetting(Me)
    End Function

End Class
