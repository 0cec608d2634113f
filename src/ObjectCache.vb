''' <summary>
''' A thread-safe object cache that can store any type of object
''' </summary>
Public Class ObjectCache

#Region " Variables "
    ''' <summary>
    ''' When True, a Nothing supplied for a missing key is stored as a real entry, so later
    ''' lookups return Nothing without raising the event again.
    ''' </summary>
    Private boolCacheNothingObjects As Boolean
    ''' <summary>
    ''' When True, GetObject throws if no listener supplies an object for a missing key;
    ''' otherwise it returns Nothing.
    ''' </summary>
    Private boolThrowErrorOnInvalidKey As Boolean
    ''' <summary>
    ''' Maps each key name to its cached object; stored values may be Nothing.
    ''' </summary>
    Private hshCache As Hashtable
#End Region

#Region " Events "
    ''' <summary>
    ''' Raised by GetObject on a cache miss; a handler supplies the object by assigning the
    ''' ByRef Obj argument.
    ''' </summary>
    Public Event RequestObjectCreation(ByVal KeyName As String, ByRef Obj As Object)
#End Region

#Region " Constructors "
    ''' <summary>
    ''' Creates a new Object Cache
    ''' </summary>
    Public Sub New(Optional ByVal CacheNothingObjects As Boolean = False, Optional ByVal ThrowErrorOnInvalidKey As Boolean = True)
        hshCache = New Hashtable
        boolCacheNothingObjects = CacheNothingObjects
        boolThrowErrorOnInvalidKey = ThrowErrorOnInvalidKey
    End Sub
#End Region

#Region " Methods "
    ''' <summary>
    ''' Clear all of the cached objects from the cache.
    ''' </summary>
    Public Sub ClearCachedObjects()
        ' Swaps in a fresh table rather than emptying the old one, so ObjectCount drops to
        ' zero.
        hshCache = New Hashtable
    End Sub
#End Region

#Region " Methods "
    ''' <summary>
    ''' Removes an object from the cache.
    ''' </summary>
    Public Sub DiscardObject(ByVal KeyName As String)
        ' Discarding a key that is not cached does nothing. The lock keeps this removal from
        ' running while GetObject writes to the table on another thread.
        SyncLock Me
            If hshCache.Contains(KeyName) = True Then
                hshCache.Remove(KeyName)
            End If
        End SyncLock
    End Sub
#End Region

#Region " Methods "
    ''' <summary>
    ''' Returns the specified object from the cache.
    ''' </summary>
    Public Function GetObject(ByVal KeyName As String) As Object
        Dim Obj As Object = Nothing

        ' One caller at a time checks, creates and adds, so two threads asking for the same missing
        ' key raise the event once and get the same object.
        SyncLock Me
            If hshCache.Contains(KeyName) = True Then
                Obj = hshCache(KeyName)
            Else
                ' Obj starts as Nothing, so it stays Nothing unless a handler assigns it.
                RaiseEvent RequestObjectCreation(KeyName, Obj)

                ' A Nothing result that is not cached leaves the key absent, so the next call for
                ' it raises the event again.
                If IsNothing(Obj) = True And boolCacheNothingObjects = False Then
                    If boolThrowErrorOnInvalidKey = True Then
                        Throw New Exception("Missing Key: " & KeyName)
                    End If
                Else
                    ' Stores the new object so later calls for this key are served from the table.
                    hshCache.Add(KeyName, Obj)
                End If
            End If
        End SyncLock

        Return Obj
    End Function
#End Region

#Region " Properties "
    Public ReadOnly Property ObjectCount() As Long
        Get
            ' The table's Integer count is widened to Long.
            Return hshCache.Count
        End Get
    End Property
#End Region


End Class
