Namespace CommandActions

    ''' <summary>
    ''' A removable binding on one surface. The surface is held weakly; Release runs the undo
    ''' action once, while the surface is still alive.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandSurfaceBindingLease

        ''' <summary>
        ''' The surface is held through a weak reference so the lease does not keep it alive. Once
        ''' the surface is collected, ToRecord reports TargetUnavailable and Release skips the undo
        ''' action.
        ''' </summary>
        Private ReadOnly _target As WeakReference
        Private ReadOnly _release As Action(Of Object)
        ''' <summary>
        ''' The flag is set once and never cleared. After that, Release does nothing and
        ''' IsActiveForTarget returns False.
        ''' </summary>
        Private _released As Boolean

        Friend ReadOnly Property CommandId As String
        Friend ReadOnly Property SurfaceKind As DRAVOLIOCommandBindingSurfaceKind
        Friend ReadOnly Property SourceName As String
        Friend ReadOnly Property WeakInvocationRoute As Boolean

        Friend Sub New(commandId As String,
                       surfaceKind As DRAVOLIOCommandBindingSurfaceKind,
                       sourceName As String,
                       target As Object,
                       release As Action(Of Object),
                       weakInvocationRoute As Boolean)
            Me.CommandId = If(commandId, String.Empty)
            Me.SurfaceKind = surfaceKind
            Me.SourceName = If(sourceName, String.Empty)
            Me.WeakInvocationRoute = weakInvocationRoute
            _target = New WeakReference(target)
            _release = release
        End Sub

        ''' <summary>
        ''' Returns True only for an unreleased lease of the same surface kind whose surface is
        ''' still alive and is the very same object. It compares references, not Equals. A collected
        ''' surface reads as Nothing, so it never matches.
        ''' </summary>
        Friend Function IsActiveForTarget(target As Object, surfaceKind As DRAVOLIOCommandBindingSurfaceKind) As Boolean
            If _released OrElse target Is Nothing OrElse surfaceKind <> Me.SurfaceKind Then Return False
            Return ReferenceEquals(_target.Target, target)
        End Function

        Friend Sub Release()
            If _released Then Return
            ' The flag is set before the undo action runs, so a call to Release from inside that
            ' action returns at once. A lease whose surface was already collected still counts as
            ' released, even though the action is skipped.
            _released = True
            Dim target = _target.Target
            If target IsNot Nothing AndAlso _release IsNot Nothing Then _release(target)
        End Sub

        ''' <summary>
        ''' Released is checked before TargetUnavailable, so a released lease reports Released
        ''' whether or not its surface still exists.
        ''' </summary>
        Friend Function ToRecord() As DRAVOLIOCommandBindingLifecycleRecord
            Dim status As DRAVOLIOCommandBindingLifecycleStatus
            If _released Then
                status = DRAVOLIOCommandBindingLifecycleStatus.Released
            ElseIf _target.Target Is Nothing Then
                status = DRAVOLIOCommandBindingLifecycleStatus.TargetUnavailable
            Else
                status = DRAVOLIOCommandBindingLifecycleStatus.Active
            End If
            Return New DRAVOLIOCommandBindingLifecycleRecord(CommandId, SurfaceKind, SourceName, status, True, WeakInvocationRoute)
        End Function

    End Class

End Namespace
