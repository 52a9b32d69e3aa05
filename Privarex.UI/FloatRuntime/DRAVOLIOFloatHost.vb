Imports SkiaSharp

Namespace FloatRuntime

''' <summary>
''' The floats that are on screen, in drawing order (lower layers first, then by arrival), with
''' the bounds each one occupies inside the host's available area.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatHost

    ''' <summary>
    ''' Read side of the host used by the presenter and the input router.
    ''' </summary>
    Friend NotInheritable Class HostState
        ''' <summary>
        ''' HostState keeps a back reference to the host and takes the host's own _gate. Its reads
        ''' therefore serialize with the host's writes.
        ''' </summary>
        Private ReadOnly _owner As DRAVOLIOFloatHost

        Friend Sub New(owner As DRAVOLIOFloatHost)
            _owner = owner
        End Sub

        ''' <summary>
        ''' A snapshot, so callers may iterate while floats open or close.
        ''' </summary>
        Friend ReadOnly Property Records As IReadOnlyList(Of DRAVOLIOFloatLifecycleRecord)
            Get
                ' The copy is taken under the gate, so a caller never sees a list half-way through
                ' an insert or removal.
                SyncLock _owner._gate
                    Return _owner._records.ToArray()
                End SyncLock
            End Get
        End Property

        Friend Function TryGetBoundsPx(handle As DRAVOLIOFloatHandle, ByRef boundsPx As SKRect) As Boolean
            Return _owner.TryGetBoundsPx(handle, boundsPx)
        End Function
    End Class

    ''' <summary>
    ''' The gate guards _records, _boundsByIdentity and _availableBoundsPx. Every method raises
    ''' Invalidated only after leaving the lock, so handlers can call back into the host without
    ''' deadlocking.
    ''' </summary>
    Private ReadOnly _gate As New Object()
    ''' <summary>
    ''' The records are kept sorted by ascending Handle.Layer, and floats of equal layer stay in
    ''' arrival order. That sorting is the drawing order.
    ''' </summary>
    Private ReadOnly _records As New List(Of DRAVOLIOFloatLifecycleRecord)()
    ''' <summary>
    ''' Bounds are keyed by "Id:Generation" (see KeyOf). A handle that reuses an Id with a new
    ''' Generation therefore never inherits an old float's bounds.
    ''' </summary>
    Private ReadOnly _boundsByIdentity As New Dictionary(Of String, SKRect)(StringComparer.Ordinal)
    Private _availableBoundsPx As SKRect = SKRect.Empty

    Friend ReadOnly Property State As HostState

    Friend Event Invalidated As EventHandler

    Friend Sub New()
        State = New HostState(Me)
    End Sub

    Friend ReadOnly Property AvailableBoundsPx As SKRect
        Get
            SyncLock _gate
                Return _availableBoundsPx
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Repaints only when the area actually changes, since the host sets it on every frame.
    ''' </summary>
    Friend Sub SetAvailableBoundsPx(availableBoundsPx As SKRect)
        SyncLock _gate
            ' The Return inside the lock exits before RequestInvalidate, so an unchanged area
            ' causes no repaint.
            If _availableBoundsPx = availableBoundsPx Then Return
            _availableBoundsPx = availableBoundsPx
        End SyncLock
        RequestInvalidate()
    End Sub

    Friend Sub RequestInvalidate()
        RaiseEvent Invalidated(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Places the record above every record of the same or a lower layer. Its bounds are the
    ''' request's initial bounds, else its available bounds, else the host's available area.
    ''' </summary>
    Friend Sub AddRecord(record As DRAVOLIOFloatLifecycleRecord)
        If record Is Nothing OrElse record.Handle Is Nothing Then Return
        SyncLock _gate
            ' Any existing entry for the same identity is dropped first. Re-adding a record moves
            ' it to the top of its layer and resets its bounds.
            RemoveLocked(record.Handle)
            Dim index = _records.Count
            ' The loop walks back from the end past records of a strictly higher layer. For
            ' example, with layers [0,0,2,2], inserting layer 1 stops at index 2 and gives
            ' [0,0,1,2,2], while inserting layer 2 lands at the end.
            While index > 0 AndAlso _records(index - 1).Handle.Layer > record.Handle.Layer
                index -= 1
            End While
            _records.Insert(index, record)
            ' Bounds are fixed once here from the request. After this only TrySetBoundsPx changes
            ' them.
            _boundsByIdentity(KeyOf(record.Handle)) = ResolveInitialBoundsLocked(record)
        End SyncLock
        RequestInvalidate()
    End Sub

    Friend Sub RemoveRecord(handle As DRAVOLIOFloatHandle)
        Dim removed As Boolean
        SyncLock _gate
            removed = RemoveLocked(handle)
        End SyncLock
        ' The host repaints only when a record matching the handle was actually present.
        If removed Then RequestInvalidate()
    End Sub

    Friend Sub Clear()
        SyncLock _gate
            _records.Clear()
            _boundsByIdentity.Clear()
        End SyncLock
        ' Clear raises Invalidated even when the host was already empty.
        RequestInvalidate()
    End Sub

    Friend Function TryGetBoundsPx(handle As DRAVOLIOFloatHandle, ByRef boundsPx As SKRect) As Boolean
        ' On any failure the out value is left as SKRect.Empty.
        boundsPx = SKRect.Empty
        If handle Is Nothing Then Return False
        SyncLock _gate
            Return _boundsByIdentity.TryGetValue(KeyOf(handle), boundsPx)
        End SyncLock
    End Function

    Friend Function TrySetBoundsPx(handle As DRAVOLIOFloatHandle, boundsPx As SKRect) As Boolean
        If handle Is Nothing Then Return False
        Dim key = KeyOf(handle)
        SyncLock _gate
            ' Only floats already added through AddRecord can have bounds set, so an unknown
            ' handle returns False. Equal bounds return True without a repaint.
            If Not _boundsByIdentity.ContainsKey(key) Then Return False
            If _boundsByIdentity(key) = boundsPx Then Return True
            _boundsByIdentity(key) = boundsPx
        End SyncLock
        RequestInvalidate()
        Return True
    End Function

    ''' <summary>
    ''' The caller must hold _gate. The bounds entry is removed even when no record matches, and the
    ''' loop removes every record with that Id and Generation, not just the first.
    ''' </summary>
    Private Function RemoveLocked(handle As DRAVOLIOFloatHandle) As Boolean
        If handle Is Nothing Then Return False
        Dim key = KeyOf(handle)
        _boundsByIdentity.Remove(key)
        Dim removed = False
        For index = _records.Count - 1 To 0 Step -1
            Dim current = _records(index).Handle
            If current IsNot Nothing AndAlso current.Id = handle.Id AndAlso current.Generation = handle.Generation Then
                _records.RemoveAt(index)
                removed = True
            End If
        Next
        Return removed
    End Function

    Private Function ResolveInitialBoundsLocked(record As DRAVOLIOFloatLifecycleRecord) As SKRect
        ' ResolvedRequest may be Nothing. In that case the host's current available area is used.
        Dim request = If(record.ResolvedRequest Is Nothing, Nothing, record.ResolvedRequest.Request)
        If request IsNot Nothing Then
            If IsUsable(request.InitialBoundsPx) Then Return request.InitialBoundsPx
            If IsUsable(request.AvailableBoundsPx) Then Return request.AvailableBoundsPx
        End If
        Return _availableBoundsPx
    End Function

    ''' <summary>
    ''' This rejects empty rects and any rect with zero or negative width or height. For example, a
    ''' rect from (10,10) to (10,50) has width 0 and falls through to the next source.
    ''' </summary>
    Private Shared Function IsUsable(rect As SKRect) As Boolean
        Return Not rect.IsEmpty AndAlso rect.Width > 0.0F AndAlso rect.Height > 0.0F
    End Function

    ''' <summary>
    ''' Invariant culture keeps the key the same under any current culture. For example, Id 7 with
    ''' Generation 3 gives "7:3".
    ''' </summary>
    Private Shared Function KeyOf(handle As DRAVOLIOFloatHandle) As String
        Return handle.Id.ToString(System.Globalization.CultureInfo.InvariantCulture) & ":" &
               handle.Generation.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

End Class

End Namespace
