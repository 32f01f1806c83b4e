' Carries one wall post's fields and its related comments, likes, flags and notifications, and
' saves itself by passing the whole object to an IPostService, which is created on first read
' unless one was assigned before.
Imports OM.Service
Imports OM.DAL

Public Class Post
	Public Property PostID As Integer

	Public Property UserKey As String
	Public Property Username As String
	Public Property DisplayName As String

	Public Property Title As String

	Public Property Message As String

	''' <summary>
	''' Both dates take the time the object is constructed, not the time it is saved.
	''' </summary>
	Public Property PostDate As DateTime = Now

	Public Property LastUpdatedDate As DateTime = Now

	Public Property IsNoComments As Boolean?
	Public Property FileName As String = String.Empty
	Public Property ImageWidth As Integer?
	Public Property ImageHeight As Integer?

	Public Property Comments As ICollection(Of Comment)
	Public Property Likes As ICollection(Of PostLike)
	Public Property Flags As ICollection(Of Flag)
	Public Property Notifications As ICollection(Of Notification)

	Private _PostService As IPostService
	Public Property Postservice As IPostService
		Get
			If _PostService Is Nothing Then
				_PostService = New PostService
			End If

			Return _PostService
		End Get
		Set(ByVal Value As IPostService)
			_PostService = Value
		End Set
	End Property

	Public Function Save() As Boolean
		Return Me.Postservice.SavePost(Me)
	End Function
End Class
