Namespace FloatRuntime

''' <summary>
''' Keeps the stack of floats that own keyboard focus; the last opened focus-owning float is the
''' current focus owner. Callers hold the runtime state lock.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatFocusManager

    Private NotInheritable Class FocusEntry
        Friend Property Handle As DRAVOLIOFloatHandle
        Friend Property ReturnTarget As Object
    End Class

    Private ReadOnly _stack As New List(Of FocusEntry)()

    Friend ReadOnly Property CurrentFocusOwner As DRAVOLIOFloatHandle
        Get
            If _stack.Count = 0 Then Return Nothing
            Return _stack(_stack.Count - 1).Handle
        End Get
    End Property

    ''' <summary>
    ''' Only floats whose descriptor owns focus or takes keyboard input join the stack.
    ''' returnTarget is handed back by ReleaseForClosing.
    ''' </summary>
    Friend Sub CaptureForOpening(record As DRAVOLIOFloatLifecycleRecord, returnTarget As Object)
        If record Is Nothing OrElse record.Handle Is Nothing Then Return
        Dim descriptor = If(record.ResolvedRequest Is Nothing, Nothing, record.ResolvedRequest.Descriptor)
        If descriptor Is Nothing Then Return
        If Not descriptor.Capabilities.HasFlag(DRAVOLIOFloatCapabilities.OwnsFocus) AndAlso
           Not descriptor.Capabilities.HasFlag(DRAVOLIOFloatCapabilities.KeyboardInput) Then
            Return
        End If
        RemoveEntry(record.Handle)
        _stack.Add(New FocusEntry() With {.Handle = record.Handle, .ReturnTarget = returnTarget})
    End Sub

    Friend Sub ReleaseForClosing(handle As DRAVOLIOFloatHandle, ByRef returnTarget As Object)
        returnTarget = Nothing
        Dim entry = RemoveEntry(handle)
        If entry IsNot Nothing Then returnTarget = entry.ReturnTarget
    End Sub

    ''' <summary>
    ''' Keyboard goes to a float only while it is open and the current focus owner.
    ''' </summary>
    Friend Function ShouldRouteKeyboardTo(record As DRAVOLIOFloatLifecycleRecord) As Boolean
        If record Is Nothing OrElse record.Handle Is Nothing Then Return False
        If record.State <> DRAVOLIOFloatLifecycleState.Open Then Return False
        Dim owner = CurrentFocusOwner
        Return owner IsNot Nothing AndAlso owner.Id = record.Handle.Id AndAlso owner.Generation = record.Handle.Generation
    End Function

    Friend Sub Clear()
        _stack.Clear()
    End Sub

    Private Function RemoveEntry(handle As DRAVOLIOFloatHandle) As FocusEntry
        If handle Is Nothing Then Return Nothing
        For index = _stack.Count - 1 To 0 Step -1
            Dim entry = _stack(index)
            If entry.Handle.Id = handle.Id AndAlso entry.Handle.Generation = handle.Generation Then
                _stack.RemoveAt(index)
                Return entry
            End If
        Next
        Return Nothing
    End Function

End Class

End Namespace
