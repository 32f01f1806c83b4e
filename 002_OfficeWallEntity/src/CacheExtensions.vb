' Adds a read-through lookup to any ICacheManager. A value already cached under the key is
' returned; otherwise the acquire delegate builds it, and it is stored and returned.
Imports System

''' <summary>
''' Extensions of ICacheManager
''' </summary>
Public Module CacheExtensions
    <System.Runtime.CompilerServices.Extension()>
    Public Function [Get](Of T)(cacheManager As ICacheManager, key As String, acquire As Func(Of T)) As T
        ' Uses a lifetime of 60, which MemoryCacheManager reads as minutes.
        Return [Get](Of T)(cacheManager, key, 60, acquire)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function [Get](Of T)(cacheManager As ICacheManager, key As String, cacheTime As Integer, acquire As Func(Of T)) As T
        If cacheManager.IsSet(key) Then
            Return cacheManager.[Get](Of T)(key)
        End If

        Dim result As T = acquire()
        cacheManager.[Set](key, result, cacheTime)
        Return result
    End Function
End Module
