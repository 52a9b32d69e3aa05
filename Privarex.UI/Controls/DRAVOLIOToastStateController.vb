Namespace Controls

    ''' <summary>
    ''' Owns the toast items in stacking order. The first maxVisible items are on screen; the rest
    ''' wait and start opening as earlier ones are purged. A visible toast opens, counts its
    ''' lifetime down while the pointer is not on it, then closes and is purged.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOToastStateController

        Friend Const OpenDurationMs As Double = 180.0R
        Friend Const CloseDurationMs As Double = 160.0R

        Private ReadOnly _items As New List(Of DRAVOLIOToastItem)()
        Private _lastId As Integer

        Friend ReadOnly Property Items As IList(Of DRAVOLIOToastItem)
            Get
                Return _items
            End Get
        End Property

        Friend ReadOnly Property HasAnyToast As Boolean
            Get
                Return _items.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' With the visible slots full, a new toast waits when queueWhenFull is set (the oldest
        ''' waiting toast is dropped beyond maxQueue); otherwise the oldest visible toast starts
        ''' closing to make room.
        ''' </summary>
        Friend Function ShowToast(options As DRAVOLIOToastOptions, maxVisible As Integer, maxQueue As Integer, queueWhenFull As Boolean) As Integer
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
            _lastId += 1
            Dim item As New DRAVOLIOToastItem(_lastId, options)
            _items.Add(item)

            Dim visible = Math.Max(1, maxVisible)
            If _items.Count > visible Then
                If queueWhenFull Then
                    While _items.Count - visible > Math.Max(0, maxQueue)
                        _items.RemoveAt(visible)
                    End While
                Else
                    For Each candidate In _items
                        If Not candidate.IsClosing Then
                            candidate.IsClosing = True
                            Exit For
                        End If
                    Next
                End If
            End If
            Return item.Id
        End Function

        Friend Function FindItem(toastId As Integer) As DRAVOLIOToastItem
            For Each item In _items
                If item.Id = toastId Then Return item
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' A visible toast closes with its exit motion; a waiting one is removed at once.
        ''' </summary>
        Friend Function Dismiss(toastId As Integer, maxVisible As Integer) As Boolean
            Dim index = _items.FindIndex(Function(candidate) candidate.Id = toastId)
            If index < 0 Then Return False
            Dim item = _items(index)
            If item.IsClosing Then Return False
            If index >= Math.Max(1, maxVisible) Then
                _items.RemoveAt(index)
                Return True
            End If
            item.IsClosing = True
            Return True
        End Function

        ''' <summary>
        ''' Advances the visible toasts by deltaMs; True when any of them changed.
        ''' </summary>
        Friend Function Tick(deltaMs As Integer, previousFrameMs As Double, maxVisible As Integer) As Boolean
            Dim stepMs = Math.Max(0.0R, deltaMs)
            If stepMs <= 0.0R Then stepMs = Math.Max(0.0R, previousFrameMs)
            Dim moved = False
            Dim visible = Math.Min(_items.Count, Math.Max(1, maxVisible))
            For index = 0 To visible - 1
                Dim item = _items(index)
                If item.IsClosing Then
                    If item.CloseProgress < 1.0F Then
                        item.CloseProgress = CSng(Math.Min(1.0R, item.CloseProgress + stepMs / CloseDurationMs))
                        moved = True
                    End If
                ElseIf item.OpenProgress < 1.0F Then
                    item.OpenProgress = CSng(Math.Min(1.0R, item.OpenProgress + stepMs / OpenDurationMs))
                    moved = True
                ElseIf item.DurationMs > 0 AndAlso Not item.IsHovered Then
                    item.RemainingMs = Math.Max(0.0R, item.RemainingMs - stepMs)
                    If item.RemainingMs <= 0.0R Then item.IsClosing = True
                    moved = True
                End If
            Next
            Return moved
        End Function

        ''' <summary>
        ''' Removes visible toasts whose close motion has finished and returns their ids.
        ''' </summary>
        Friend Function PurgeClosed(maxVisible As Integer) As List(Of Integer)
            Dim purged As New List(Of Integer)()
            Dim visible = Math.Min(_items.Count, Math.Max(1, maxVisible))
            For index = visible - 1 To 0 Step -1
                Dim item = _items(index)
                If item.IsClosing AndAlso item.CloseProgress >= 1.0F Then
                    purged.Add(item.Id)
                    _items.RemoveAt(index)
                End If
            Next
            Return purged
        End Function

        ''' <summary>
        ''' True while a visible toast is opening, closing or counting its lifetime down.
        ''' </summary>
        Friend Function HasActiveMotion(maxVisible As Integer) As Boolean
            Dim visible = Math.Min(_items.Count, Math.Max(1, maxVisible))
            For index = 0 To visible - 1
                Dim item = _items(index)
                If item.IsClosing OrElse item.OpenProgress < 1.0F Then Return True
                If item.DurationMs > 0 AndAlso item.RemainingMs > 0.0R Then Return True
            Next
            Return False
        End Function

        Friend Sub ClearAllImmediate()
            _items.Clear()
        End Sub

        Friend Sub Clear()
            _items.Clear()
        End Sub

    End Class

End Namespace
