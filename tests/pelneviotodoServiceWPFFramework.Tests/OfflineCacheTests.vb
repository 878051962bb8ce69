Imports pelnevio.todoService.WPFFramework

Public Class OfflineCacheTests

    <Fact>
    Public Async Function MemoryCacheLoadsEachKeyOnce() As Task
        Dim cache As New DoubleLayeredCache(TimeSpan.FromMinutes(5))
        Dim loads = 0
        ' The loader counts its own calls, so the test can tell whether the second read reached
        ' the loader or was answered from the cache.
        Dim loader As Func(Of String, Task(Of String)) = Function(key)
                                                             loads += 1
                                                             Return Task.FromResult("Wert " & key)
                                                         End Function

        Dim first = Await cache.TryGetDataAsync(Of String)("a", Function(k) loader(k))
        ' The same key is read again well inside the five-minute span given to the cache, so the
        ' stored value should answer it.
        Dim second = Await cache.TryGetDataAsync(Of String)("a", Function(k) loader(k))

        Assert.Equal("Wert a", first)
        Assert.Equal("Wert a", second)
        Assert.Equal(1, loads)
    End Function
End Class
