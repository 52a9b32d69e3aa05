Namespace CommandActions

    ''' <summary>
    ''' Lifecycle state of one binding: whether it is active, released or lost its surface, whether
    ''' it can be released, and whether the surface reaches the registry only weakly.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandBindingLifecycleRecord

        Friend ReadOnly Property CommandId As String
        Friend ReadOnly Property SurfaceKind As DRAVOLIOCommandBindingSurfaceKind
        Friend ReadOnly Property SourceName As String
        Friend ReadOnly Property Status As DRAVOLIOCommandBindingLifecycleStatus
        Friend ReadOnly Property CanRelease As Boolean
        Friend ReadOnly Property WeakInvocationRoute As Boolean

        Friend Sub New(commandId As String,
                       surfaceKind As DRAVOLIOCommandBindingSurfaceKind,
                       sourceName As String,
                       status As DRAVOLIOCommandBindingLifecycleStatus,
                       canRelease As Boolean,
                       weakInvocationRoute As Boolean)
            Me.CommandId = If(commandId, String.Empty)
            Me.SurfaceKind = surfaceKind
            Me.SourceName = If(sourceName, String.Empty)
            Me.Status = status
            Me.CanRelease = canRelease
            Me.WeakInvocationRoute = weakInvocationRoute
        End Sub

    End Class

End Namespace
