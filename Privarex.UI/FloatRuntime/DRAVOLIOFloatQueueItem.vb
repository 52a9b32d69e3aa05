Namespace FloatRuntime

''' <summary>
''' A resolved request waiting for its slot, numbered in arrival order across all slots.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatQueueItem

    Friend ReadOnly Property ResolvedRequest As DRAVOLIOFloatResolvedRequest

    Friend Sub New(sequence As Long, resolvedRequest As DRAVOLIOFloatResolvedRequest)
        Me.ResolvedRequest = resolvedRequest
    End Sub

End Class

End Namespace
