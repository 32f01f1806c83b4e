' Links a user key to a friend's key and display name, and saves that link through an
' IUserFriendService, which is created as a UserFriendService on first read if none was assigned.
Imports OM.DAL

Public Class UserFriend
	Public Property FriendID As Integer

	Public Property UserKey As String

	Public Property FriendUserKey As String

	Public Property FriendDisplayName As String

	Private _UserFriendService As IUserFriendService
	Public Property UserFriendService As IUserFriendService
		Get
			If _UserFriendService Is Nothing Then
				_UserFriendService = New UserFriendService
			End If

			Return _UserFriendService
		End Get
		Set(ByVal Value As IUserFriendService)
			_UserFriendService = Value
		End Set
	End Property

	Public Function Save() As Boolean
		Return Me.UserFriendService.SaveUserFriend(Me)
	End Function
End Class
