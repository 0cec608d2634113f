''' <summary>
''' Checks that ObjectCache asks its RequestObjectCreation handlers for an object only when a key is
''' not held, keeps it until it is discarded or cleared, and shares one object between concurrent
''' callers. It also checks how the constructor arguments treat a key for which the handler supplies
''' nothing: throw, return Nothing without keeping it, or keep Nothing as the cached value.
''' </summary>
Public Class ObjectCacheTests

    <Fact>
    Public Sub MadeObjectIsServedFromTheCacheUntilDiscarded()
        Dim Cache As New ObjectCache()
        Dim Asked As Integer = 0
        ' The handler appends its call count to the key, so each result shows which creation
        ' produced it, such as "a1" first and "a3" after discarding.
        AddHandler Cache.RequestObjectCreation, Sub(Key As String, ByRef Obj As Object)
                                                    Asked += 1
                                                    Obj = Key & Asked
                                                End Sub
        Assert.Equal("a1", Cache.GetObject("a"))
        Assert.Equal("a1", Cache.GetObject("a"))
        Assert.Equal(1, Asked)
        Assert.Equal("b2", Cache.GetObject("b"))
        Assert.Equal(2L, Cache.ObjectCount)

        Cache.DiscardObject("a")
        ' Discarding a key that was never cached must leave the count unchanged.
        Cache.DiscardObject("never cached")
        Assert.Equal(1L, Cache.ObjectCount)
        Assert.Equal("a3", Cache.GetObject("a"))

        Cache.ClearCachedObjects()
        Assert.Equal(0L, Cache.ObjectCount)
        Assert.Equal("b4", Cache.GetObject("b"))

        ' Two threads asking for the same missing key get one object.
        Dim SharedCache As New ObjectCache()
        AddHandler SharedCache.RequestObjectCreation, Sub(Key As String, ByRef Obj As Object)
                                                          ' The sleep keeps the first creation running long
                                                          ' enough for the second task to ask for the same key
                                                          ' meanwhile.
                                                          Threading.Thread.Sleep(100)
                                                          Obj = New Object
                                                      End Sub
        Dim Callers As Threading.Tasks.Task(Of Object)() = {Threading.Tasks.Task.Run(Function() SharedCache.GetObject("k")), Threading.Tasks.Task.Run(Function() SharedCache.GetObject("k"))}
        Assert.Same(Callers(0).Result, Callers(1).Result)
        Assert.Equal(1L, SharedCache.ObjectCount)
    End Sub

    <Fact>
    Public Sub KeyNoHandlerSuppliesFollowsTheConstructorOptions()
        Dim Asked As Integer = 0
        ' This handler never assigns Obj, so it leaves it Nothing and only counts calls.
        Dim Count As ObjectCache.RequestObjectCreationEventHandler = Sub(Key As String, ByRef Obj As Object) Asked += 1

        Dim Strict As New ObjectCache()
        AddHandler Strict.RequestObjectCreation, Count
        Assert.Equal("Missing Key: k", Assert.Throws(Of Exception)(Function() Strict.GetObject("k")).Message)

        Dim Lenient As New ObjectCache(False, False)
        AddHandler Lenient.RequestObjectCreation, Count
        Asked = 0
        ' With both arguments False, a missing object gives Nothing and nothing is kept, so each
        ' call asks the handler again.
        Assert.Null(Lenient.GetObject("k"))
        Assert.Null(Lenient.GetObject("k"))
        Assert.Equal(2, Asked)
        Assert.Equal(0L, Lenient.ObjectCount)

        Dim KeepsNothing As New ObjectCache(True)
        AddHandler KeepsNothing.RequestObjectCreation, Count
        Asked = 0
        ' With True, the Nothing result is kept as a cached entry, so the handler is asked once
        ' and the count becomes 1.
        Assert.Null(KeepsNothing.GetObject("k"))
        Assert.Null(KeepsNothing.GetObject("k"))
        Assert.Equal(1, Asked)
        Assert.Equal(1L, KeepsNothing.ObjectCount)
    End Sub

End Class
