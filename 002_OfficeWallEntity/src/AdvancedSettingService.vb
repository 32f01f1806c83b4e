''' <summary>
''' Inserts or updates an AdvancedSetting through a short-lived OfficeWallEntities context;
''' SettingID 0 marks a new row.
''' </summary>
Public Class AdvancedSettingService
	Implements IAdvancedSettingService
	Public Function SaveAdvancedSetting(setting As AdvancedSetting) As Boolean Implements IAdvancedSettingService.SaveAdvancedSetting
		Using dba As New OfficeWallEntities()
			If setting.SettingID = 0 Then
				dba.AdvancedSettings.Add(setting)
			Else
				dba.Entry(setting).State = System.Data.EntityState.Modified
			End If

			' The Integer row count converts to the Boolean result: nonzero gives True, zero gives
			' False.
			Return dba.SaveChanges()
		End Using

	End Function
End Class

Public Interface IAdvancedSettingService

	Function SaveAdvancedSetting(setting As AdvancedSetting) As Boolean


End Interface
