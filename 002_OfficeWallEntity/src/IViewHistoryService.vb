''' <summary>
''' ViewHistoryService saves a ViewHistory, inserting through the ViewHistorys set when
''' ViewHistoryID is 0 and updating otherwise.
''' </summary>
Public Interface IViewHistoryService
	Function SaveViewHistory(viewHistory As ViewHistory) As Boolean
End Interface
Public Class ViewHistoryService
	Implements IViewHistoryService
	Public Function SaveViewHistory(viewHistory As ViewHistory) As Boolean Implements IViewHistoryService.SaveViewHistory
		Using dba As New OfficeWallEntities()
			If viewHistory.ViewHistoryID = 0 Then
				dba.ViewHistorys.Add(viewHistory)
			Else
				dba.Entry(viewHistory).State = System.Data.EntityState.Modified
			End If

			' Each call opens and disposes its own context, so nothing stays tracked between
			' saves.
			Return dba.SaveChanges()
           End Using

       End Function
   End Class
