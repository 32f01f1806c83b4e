' Implements ICacheManager over the process-wide MemoryCache.Default, so every instance shares one
' store. Entries get an absolute expiry in minutes, null values are not stored, and keys can be
' removed singly, by regular expression or all at once.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.Caching
Imports System.Text.RegularExpressions

Public Class MemoryCacheManager
    Implements ICacheManager

    Protected ReadOnly Property Cache() As ObjectCache
        Get
            Return MemoryCache.Default
        End Get
    End Property

    Public Function [Get](Of T)(key As String) As T Implements ICacheManager.Get
        Return DirectCast(Cache(key), T)
    End Function

    Public Sub [Set](key As String, data As Object, cacheTime As Integer) Implements ICacheManager.Set
        If data Is Nothing Then
            Return
        End If

        Dim policy = New CacheItemPolicy()
        ' cacheTime is in minutes, so 60 gives an entry that expires one hour after Set,
        ' regardless of how often it is read.
        policy.AbsoluteExpiration = DateTime.Now + TimeSpan.FromMinutes(cacheTime)
        Cache.Add(New CacheItem(key, data), policy)
    End Sub

    Public Function IsSet(key As String) As Boolean Implements ICacheManager.IsSet
        Return (Cache.Contains(key))
    End Function

    Public Sub Remove(key As String) Implements ICacheManager.Remove
        Cache.Remove(key)
    End Sub

    Public Sub RemoveByPattern(pattern As String) Implements ICacheManager.RemoveByPattern
        Dim regex = New Regex(pattern, RegexOptions.Singleline Or RegexOptions.Compiled Or RegexOptions.IgnoreCase)

        ' Matching keys are gathered first and removed in a second pass, so the cache is not
        ' changed while it is being enumerated.
        Dim keysToRemove = New List(Of [String])()

        For Each item As KeyValuePair(Of [String], Object) In Cache
            If regex.IsMatch(item.Key) Then
                keysToRemove.Add(item.Key)
            End If
        Next

        For Each key As String In keysToRemove
            Remove(key)
        Next
    End Sub

    Public Sub Clear() Implements ICacheManager.Clear
        For Each item As KeyValuePair(Of [String], Object) In Cache
            Remove(item.Key)
        Next
    End Sub
End Class
