''' <summary>
''' UserFriendService saves a UserFriend and treats FriendID 0 as the sign of a new row.
''' </summary>
Public Interface IUserFriendService
	Function SaveUserFriend(userFriend As UserFriend) As Boolean
End Interface
Public Class UserFriendService
	Implements IUserFriendService
	Public Function SaveUserFriend(userFriend As UserFriend) As Boolean Implements IUserFriendService.SaveUserFriend
		Using dba As New OfficeWallEntities()
			If userFriend.FriendID = 0 Then
				dba.UserFriends.Add(userFriend)
			Else
				' Attaching as Modified updates the existing row that matches FriendID.
				dba.Entry(userFriend).State = System.Data.EntityState.Modified
			End If

			Return dba.SaveChanges()
           End Using

       End Function
   End Class
