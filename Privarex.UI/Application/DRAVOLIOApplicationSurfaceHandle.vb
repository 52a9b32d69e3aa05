' A public wrapper around a float runtime handle. It exposes the id, the keys and the lifecycle
' flags, and it translates the state and the close reasons through the contract mapper. The
' wrapper caches nothing: each property reads the wrapped handle when called. The constructor
' rejects Nothing, while FromFloatHandle turns Nothing into Nothing.
Namespace Application
Public NotInheritable Class DRAVOLIOApplicationSurfaceHandle
    ''' <summary>
    ''' This is the only field, set once and never Nothing after construction, so the members use it
    ''' without checks.
    ''' </summary>
    Private ReadOnly _handle As Privarex.UI.FloatRuntime.DRAVOLIOFloatHandle

    Friend Sub New(handle As Privarex.UI.FloatRuntime.DRAVOLIOFloatHandle)
        If handle Is Nothing Then Throw New ArgumentNullException(NameOf(handle))
        _handle = handle
    End Sub

    Friend ReadOnly Property FloatHandleCore As Privarex.UI.FloatRuntime.DRAVOLIOFloatHandle
        Get
            Return _handle
        End Get
    End Property

    Public ReadOnly Property Id As Long
        Get
            Return _handle.Id
        End Get
    End Property

    Public ReadOnly Property SurfaceKey As String
        Get
            Return _handle.FloatKey
        End Get
    End Property

    Public ReadOnly Property OwnerKey As String
        Get
            Return _handle.OwnerKey
        End Get
    End Property

    Public ReadOnly Property State As DRAVOLIOApplicationSurfaceState
        Get
            ' The state reflects the wrapped handle at the moment of the call, mapped through the
            ' contract mapper.
            Return DRAVOLIOApplicationSurfaceContractMapper.ToApplicationSurfaceState(_handle.State)
        End Get
    End Property

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _handle.IsOpen
        End Get
    End Property

    Public ReadOnly Property IsClosing As Boolean
        Get
            Return _handle.IsClosing
        End Get
    End Property

    Public ReadOnly Property IsClosed As Boolean
        Get
            Return _handle.IsClosed
        End Get
    End Property

    Public Function Close(Optional reason As DRAVOLIOApplicationCloseReason = DRAVOLIOApplicationCloseReason.Programmatic) As Boolean
        ' With no argument the reason is Programmatic. The Boolean result comes straight from the
        ' float handle's Close.
        Return _handle.Close(DRAVOLIOApplicationSurfaceContractMapper.ToFloatCloseReason(reason))
    End Function

    Friend Shared Function FromFloatHandle(handle As Privarex.UI.FloatRuntime.DRAVOLIOFloatHandle) As DRAVOLIOApplicationSurfaceHandle
        ' Unlike New, which throws, this returns Nothing for a Nothing handle, so callers must
        ' check the result.
        If handle Is Nothing Then Return Nothing
        Return New DRAVOLIOApplicationSurfaceHandle(handle)
    End Function

    Public Overrides Function ToString() As String
        ' Invariant culture keeps the formatting of Id the same whatever the current culture is.
        ' State prints the name of the application enum member.
        Return String.Format(Globalization.CultureInfo.InvariantCulture,
                             "DRAVOLIOApplicationSurfaceHandle(Id={0}, SurfaceKey={1}, OwnerKey={2}, State={3})",
                             Id, SurfaceKey, OwnerKey, State)
    End Function

End Class
End Namespace
