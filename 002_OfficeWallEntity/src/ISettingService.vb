''' <summary>
''' SettingService saves a Setting, inserting it when SettingID is 0 and updating it otherwise.
''' </summary>
Public Interface ISettingService
	Function SaveSetting(setting As Setting) As Boolean
End Interface
Public Class SettingService
	Implements ISettingService
	Public Function SaveSetting(setting As Setting) As Boolean Implements ISettingService.SaveSetting
		Using dba As New OfficeWallEntities()
			If setting.SettingID = 0 Then
				dba.Settings.Add(setting)
			Else
				dba.Entry(setting).State = System.Data.EntityState.Modified
			End If

               ' A zero row count converts to False, and any other count converts to True.
               Return dba.SaveChanges()
           End Using
       End Function
   End Class
