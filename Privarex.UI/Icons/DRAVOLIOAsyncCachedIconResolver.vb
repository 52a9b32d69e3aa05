' Wraps a slow icon resolver so that lookups never block. ResolveIcon answers from a
' case-insensitive cache; on a miss it returns an empty result and queues a background load.
' LoadAsync runs each load on the thread pool behind a semaphore, asks the inner resolver, stores
' any result that has an icon and raises IconChanged so callers can ask again and hit the cache.
' The pending map stops the same key loading twice at once, and the cache is capped by evicting
' one entry before an insert. Dispose cancels the shared token, frees cached images and disposes
' the inner resolver.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Threading.Tasks
Imports Privarex.UI.Platform
Imports Privarex.UI.Performance

Namespace Icons
    Friend NotInheritable Class DRAVOLIOAsyncCachedIconResolver
        Implements IMASIconResolver
        Implements IMASIconInvalidationSource
        Implements IDisposable

        Private ReadOnly _inner As IMASIconResolver
        Private ReadOnly _keyProvider As IMASIconCacheKeyProvider
        ''' <summary>
        ''' Holds only results that have an icon. Keys compare without case, so "A.PNG" and "a.png"
        ''' share one entry and one image.
        ''' </summary>
        Private ReadOnly _cache As New ConcurrentDictionary(Of String, DRAVOLIOIconResult)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Keys whose load is queued or running. The byte value is unused; the map acts as a
        ''' concurrent set that lets QueueLoad start one load per key.
        ''' </summary>
        Private ReadOnly _pending As New ConcurrentDictionary(Of String, Byte)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Caps how many inner resolutions run at once. Each successful WaitAsync in LoadAsync is
        ''' paired with a Release in its Finally block.
        ''' </summary>
        Private ReadOnly _semaphore As SemaphoreSlim
        Private ReadOnly _maxCacheCount As Integer
        Private ReadOnly _disposeLock As New Object

        ''' <summary>
        ''' One token is shared by all loads. Dispose cancels it so that queued and waiting loads
        ''' stop at their next check.
        ''' </summary>
        Private _cts As CancellationTokenSource
        Private _disposed As Boolean

        Public Event IconChanged As EventHandler Implements IMASIconInvalidationSource.IconChanged

        Friend Sub New(inner As IMASIconResolver,
                       maxCacheCount As Integer,
                       maxConcurrentLoads As Integer)
            If inner Is Nothing Then
                Throw New ArgumentNullException("inner")
            End If

            _inner = inner
            _keyProvider = TryCast(inner, IMASIconCacheKeyProvider)

            ' The inner resolver must supply the cache keys, because this class has no way of its
            ' own to tell requests apart.
            If _keyProvider Is Nothing Then
                Throw New ArgumentException("Inner resolver must implement IMASIconCacheKeyProvider.", "inner")
            End If

            ' Clamps the settings: the cache holds at least 64 entries and loads run 1 to 4 at a
            ' time, so 0 becomes 1 and 8 becomes 4.
            If maxCacheCount < 64 Then maxCacheCount = 64
            If maxConcurrentLoads < 1 Then maxConcurrentLoads = 1
            If maxConcurrentLoads > 4 Then maxConcurrentLoads = 4

            _maxCacheCount = maxCacheCount
            _semaphore = New SemaphoreSlim(maxConcurrentLoads, maxConcurrentLoads)
            _cts = New CancellationTokenSource()
        End Sub

        ''' <summary>
        ''' Never waits on the inner resolver. A hit returns the cached result; a miss returns None
        ''' now, and the icon arrives later through IconChanged.
        ''' </summary>
        Public Function ResolveIcon(request As DRAVOLIOIconRequest) As DRAVOLIOIconResult Implements IMASIconResolver.ResolveIcon
            If _disposed Then
                Return DRAVOLIOIconResult.None()
            End If

            If request Is Nothing Then
                Return DRAVOLIOIconResult.None()
            End If

            Dim key As String = _keyProvider.BuildCacheKey(request)

            If String.IsNullOrWhiteSpace(key) Then
                Return DRAVOLIOIconResult.None()
            End If

            Dim cached As DRAVOLIOIconResult = Nothing

            If _cache.TryGetValue(key, cached) Then
                If cached IsNot Nothing AndAlso cached.HasIcon Then
                    DRAVOLIOPerformanceSystem.RecordCacheHit(DRAVOLIOPerformanceCacheKind.IconResolver)
                    Return cached
                End If
            End If

            DRAVOLIOPerformanceSystem.RecordCacheMiss(DRAVOLIOPerformanceCacheKind.IconResolver)

            ' The background load works on a new request built from this one's Path, DisplayName,
            ' Kind, SizeDip and Dpi.
            QueueLoad(key, CloneRequest(request))

            Return DRAVOLIOIconResult.None()
        End Function

        Private Sub QueueLoad(key As String, request As DRAVOLIOIconRequest)
            If _disposed Then Return
            If String.IsNullOrWhiteSpace(key) Then Return
            If request Is Nothing Then Return

            ' Returns when the key is already in flight, so repeated misses during a slow load
            ' queue nothing more.
            If Not _pending.TryAdd(key, 0) Then
                Return
            End If

            DRAVOLIOPerformanceSystem.RecordAsyncLoadStarted()

            Dim token As CancellationToken = _cts.Token

            ' Passing the token to Task.Run also keeps the load from starting if the token was
            ' cancelled first.
            Task.Run(Async Function()
                         Await LoadAsync(key, request, token).ConfigureAwait(False)
                     End Function, token)
        End Sub

        Private Sub AddToCache(key As String, result As DRAVOLIOIconResult)
            If result Is Nothing Then Return
            If Not result.HasIcon Then Return

            If _disposed Then
                DisposeResult(result)
                Return
            End If

            If String.IsNullOrWhiteSpace(key) Then
                DisposeResult(result)
                Return
            End If

            ' When the cache is full, one entry is evicted before adding, so with a limit of 512
            ' the 513th insert first drops one.
            If _cache.Count >= _maxCacheCount Then
                RemoveOneFromCache()
            End If

            ' TryAdd fails when another path already stored this key. The new image is disposed so
            ' that only the stored one stays alive.
            If Not _cache.TryAdd(key, result) Then
                DisposeResult(result)
            End If
        End Sub

        ''' <summary>
        ''' Evicts whichever key the dictionary enumerates first, not the oldest or least used. Exit
        ''' For ends the loop after one attempt, whether or not the removal succeeded.
        ''' </summary>
        Private Sub RemoveOneFromCache()
            For Each key As String In _cache.Keys
                Dim removed As DRAVOLIOIconResult = Nothing

                If _cache.TryRemove(key, removed) Then
                    DRAVOLIOPerformanceSystem.RecordCacheInvalidated(DRAVOLIOPerformanceCacheKind.IconResolver)
                    DisposeResult(removed)

                End If

                Exit For
            Next
        End Sub

        ''' <summary>
        ''' Removes entries one at a time instead of calling Clear, so each removed image is
        ''' disposed and counted.
        ''' </summary>
        Friend Sub ClearCache()
            For Each key As String In _cache.Keys
                Dim removed As DRAVOLIOIconResult = Nothing

                If _cache.TryRemove(key, removed) Then
                    DRAVOLIOPerformanceSystem.RecordCacheInvalidated(DRAVOLIOPerformanceCacheKind.IconResolver)
                    DisposeResult(removed)
                End If
            Next
        End Sub

        Private Sub RemovePending(key As String)
            If String.IsNullOrWhiteSpace(key) Then Return

            Dim ignored As Byte = 0

            _pending.TryRemove(key, ignored)
        End Sub

        Private Shared Function CloneRequest(request As DRAVOLIOIconRequest) As DRAVOLIOIconRequest
            Return New DRAVOLIOIconRequest(
                request.Path,
                request.DisplayName,
                request.Kind,
                request.SizeDip,
                request.Dpi
            )
        End Function

        ''' <summary>
        ''' Only results carrying an SkImage own something to free; all other results are left
        ''' untouched.
        ''' </summary>
        Private Shared Sub DisposeResult(result As DRAVOLIOIconResult)
            If result Is Nothing Then Return
            If Not result.HasSkImage Then Return
            If result.Image Is Nothing Then Return

            Try
                result.Image.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "DisposeResult")
            End Try
        End Sub

        ''' <summary>
        ''' Runs on the background load's thread, so handlers are called off the UI thread. Handler
        ''' exceptions are swallowed so they don't fault the load task.
        ''' </summary>
        Private Sub RaiseIconChanged()

            If _disposed Then Return

            Try
                RaiseEvent IconChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, "RaiseIconChanged")
            End Try

        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The lock lets only the first call proceed. Cancelling before the cleanup below lets
            ' running loads see the token and drop their results instead of caching them.
            SyncLock _disposeLock
                If _disposed Then Return
                _disposed = True

                If _cts IsNot Nothing Then
                    Try
                        _cts.Cancel()
                    Catch ex As Exception
                        Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
                    End Try
                End If
            End SyncLock

            ' ClearCache runs after _disposed is set, so AddToCache disposes late results instead
            ' of inserting them after the clear.
            ClearCache()
            _pending.Clear()

            Dim disposableInner As IDisposable = TryCast(_inner, IDisposable)
            If disposableInner IsNot Nothing Then
                Try
                    disposableInner.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
                End Try
            End If

            If _cts IsNot Nothing Then
                Try
                    _cts.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
                End Try
                _cts = Nothing
            End If

            ' A load may still reach its Finally block after this point, which is why its Release
            ' is wrapped in Try.
            Try
                _semaphore.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
            End Try
        End Sub

        ''' <summary>
        ''' Runs once per queued key. It checks for disposal and cancellation before waiting, after
        ''' getting a slot and after the inner resolve, because Dispose can run during any of these
        ''' steps.
        ''' </summary>
        Private Async Function LoadAsync(key As String,
                                         request As DRAVOLIOIconRequest,
                                         token As CancellationToken) As Task
            If _disposed OrElse token.IsCancellationRequested Then
                DRAVOLIOPerformanceSystem.RecordAsyncLoadCancelled()
                Return
            End If

            Try
                ' Throttle concurrency
                Await _semaphore.WaitAsync(token).ConfigureAwait(False)
            Catch ex As Exception
                ' WaitAsync throws when the token is cancelled. Any other exception, such as one
                ' from a disposed semaphore, counts as a failure.
                If token.IsCancellationRequested Then
                    DRAVOLIOPerformanceSystem.RecordAsyncLoadCancelled()
                Else
                    DRAVOLIOPerformanceSystem.RecordAsyncLoadFailed()
                End If

                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, "LoadAsync")
                ' No slot was acquired, so only the pending mark is cleared and Release is
                ' skipped.
                RemovePending(key)
                Return
            End Try

            Try
                If _disposed OrElse token.IsCancellationRequested Then
                    Return
                End If

                ' Another load for the same key may have filled the cache while this one waited.
                If _cache.ContainsKey(key) Then
                    Return ' Double check after waiting
                End If

                Dim newResult As DRAVOLIOIconResult = Nothing

                Try
                    newResult = _inner.ResolveIcon(request)
                    DRAVOLIOPerformanceSystem.RecordAsyncLoadCompleted()
                Catch ex As Exception
                    DRAVOLIOPerformanceSystem.RecordAsyncLoadFailed()
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, "LoadAsync")
                    newResult = Nothing
                End Try

                ' A result produced after disposal or cancellation is disposed here, since nothing
                ' else will own it.
                If _disposed OrElse token.IsCancellationRequested Then
                    DRAVOLIOPerformanceSystem.RecordAsyncLoadCancelled()
                    DisposeResult(newResult)
                    Return
                End If

                ' Results without an icon aren't cached. Once the Finally block clears the pending
                ' mark, the next ResolveIcon miss queues a fresh attempt.
                If newResult IsNot Nothing AndAlso newResult.HasIcon Then
                    AddToCache(key, newResult)
                    RaiseIconChanged()
                End If
            Finally
                ' Clears the key on every exit path after the slot was acquired, so later misses
                ' can queue the key again.
                RemovePending(key)
                Try
                    _semaphore.Release()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, "LoadAsync")
                End Try
            End Try
        End Function
    End Class
End Namespace
