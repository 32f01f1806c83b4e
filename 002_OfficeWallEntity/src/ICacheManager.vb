''' <summary>
''' Contract for a keyed cache: typed reads, timed writes, existence checks, and removal by one key,
''' by pattern or of everything.
''' </summary>
Public Interface ICacheManager

	Function [Get](Of T)(key As String) As T

	Sub [Set](key As String, data As Object, cacheTime As Integer)

	Function IsSet(ByVal key As String) As Boolean

	Sub Remove(ByVal key As String)

	Sub RemoveByPattern(ByVal pattern As String)

	Sub Clear()
End Interface
