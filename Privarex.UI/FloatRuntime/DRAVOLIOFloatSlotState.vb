Namespace FloatRuntime

''' <summary>
''' The float currently holding one slot and the requests queued behind it. Callers hold the
''' runtime state lock.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatSlotState

    Private ReadOnly _queue As New Queue(Of DRAVOLIOFloatQueueItem)()

    Friend ReadOnly Property Slot As DRAVOLIOFloatSlot
    Friend Property Current As DRAVOLIOFloatLifecycleRecord

    Friend Sub New(slot As DRAVOLIOFloatSlot)
        Me.Slot = slot
    End Sub

    Friend ReadOnly Property HasCurrent As Boolean
        Get
            Return Current IsNot Nothing
        End Get
    End Property

    Friend Sub Enqueue(item As DRAVOLIOFloatQueueItem)
        _queue.Enqueue(item)
    End Sub

    Friend Function TryDequeue(ByRef item As DRAVOLIOFloatQueueItem) As Boolean
        item = Nothing
        If _queue.Count = 0 Then Return False
        item = _queue.Dequeue()
        Return True
    End Function

    Friend Sub ClearQueue()
        _queue.Clear()
    End Sub

End Class

End Namespace
