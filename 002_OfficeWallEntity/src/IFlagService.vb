''' <summary>
''' FlagService saves a Flag, adding it when FlagID is 0 and otherwise updating it.
''' </summary>
Public Interface IFlagService
	Function SaveFlag(flag As Flag) As Boolean
End Interface
Public Class FlagService
	Implements IFlagService
	Public Function SaveFlag(flag As Flag) As Boolean Implements IFlagService.SaveFlag
		Using dba As New OfficeWallEntities()
			If flag.FlagID = 0 Then
				dba.Flags.Add(flag)
			Else
				dba.Entry(flag).State = System.Data.EntityState.Modified
			End If
               ' Returns True only if at least one row was written.
               Return dba.SaveChanges()
           End Using
       End Function
   End Class
