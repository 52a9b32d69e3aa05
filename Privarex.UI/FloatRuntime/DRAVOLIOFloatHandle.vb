' Represents one shown float. Its identity (id, generation, float key, owner, slot, layer, scope)
' is fixed at construction, and only its lifecycle state changes afterwards, through SetState.
' Close does not change the state itself. It hands the request to the callback given at
' construction and returns that callback's answer. State maps the internal lifecycle value to the
' public state enum, and the Is* properties read the internal value directly.
Namespace FloatRuntime
Friend NotInheritable Class DRAVOLIOFloatHandle

    ''' <summary>
    ''' The close callback receives this handle and the reason. When it is Nothing, Close returns
    ''' False and does nothing else.
    ''' </summary>
    Private ReadOnly _requestClose As Func(Of DRAVOLIOFloatHandle, DRAVOLIOFloatCloseReason, Boolean)
    ''' <summary>
    ''' Only the constructor and SetState write this field. No transition order is enforced here.
    ''' </summary>
    Private _state As DRAVOLIOFloatLifecycleState

    Friend ReadOnly Property Id As Long
    Friend ReadOnly Property Generation As Long
    Friend ReadOnly Property FloatKey As String
    Friend ReadOnly Property OwnerKey As String
    Friend ReadOnly Property OwnerToken As DRAVOLIOFloatOwnerToken
    Friend ReadOnly Property Slot As DRAVOLIOFloatSlot
    Friend ReadOnly Property Layer As DRAVOLIOFloatLayerLevel
    Friend ReadOnly Property Scope As DRAVOLIOFloatScope

    Friend ReadOnly Property State As DRAVOLIOFloatState
        Get
            Return ToPublicState(_state)
        End Get
    End Property

    Friend ReadOnly Property LifecycleStateCore As DRAVOLIOFloatLifecycleState
        Get
            Return _state
        End Get
    End Property

    Friend ReadOnly Property IsOpen As Boolean
        Get
            Return _state = DRAVOLIOFloatLifecycleState.Open
        End Get
    End Property

    Friend ReadOnly Property IsClosing As Boolean
        Get
            Return _state = DRAVOLIOFloatLifecycleState.Closing
        End Get
    End Property

    ''' <summary>
    ''' Disposed also counts as closed. Requested and Opening make IsOpen, IsClosing and IsClosed
    ''' all False.
    ''' </summary>
    Friend ReadOnly Property IsClosed As Boolean
        Get
            Return _state = DRAVOLIOFloatLifecycleState.Closed OrElse
                   _state = DRAVOLIOFloatLifecycleState.Disposed
        End Get
    End Property

    Friend Sub New(id As Long,
                   generation As Long,
                   floatKey As String,
                   ownerKey As String,
                   ownerToken As DRAVOLIOFloatOwnerToken,
                   slot As DRAVOLIOFloatSlot,
                   layer As DRAVOLIOFloatLayerLevel,
                   scope As DRAVOLIOFloatScope,
                   initialState As DRAVOLIOFloatLifecycleState,
                   requestClose As Func(Of DRAVOLIOFloatHandle, DRAVOLIOFloatCloseReason, Boolean))
        ' Id and generation must both be at least 1. A zero or negative value throws before any
        ' field is set.
        If id <= 0L Then Throw New ArgumentOutOfRangeException(NameOf(id))
        If generation <= 0L Then Throw New ArgumentOutOfRangeException(NameOf(generation))
        If String.IsNullOrWhiteSpace(floatKey) Then Throw New ArgumentException("FloatKey is required.", NameOf(floatKey))

        ' A supplied token takes priority, and the ownerKey argument is then ignored. Otherwise
        ' the key is trimmed into a token. OwnerKey is then taken from the token so the two always
        ' agree. For example, no token and ownerKey " main " give OwnerKey "main". No token and a
        ' Nothing key give the shared Empty token and OwnerKey "".
        Dim token = If(ownerToken, DRAVOLIOFloatOwnerToken.FromKey(ownerKey))
        ownerKey = token.Key

        Me.Id = id
        Me.Generation = generation
        Me.FloatKey = floatKey
        Me.OwnerKey = ownerKey
        Me.OwnerToken = token
        Me.Slot = slot
        Me.Layer = layer
        Me.Scope = scope
        _state = initialState
        _requestClose = requestClose
    End Sub

    Friend Function Close(Optional reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic) As Boolean
        If _requestClose Is Nothing Then Return False
        Return _requestClose(Me, reason)
    End Function

    ''' <summary>
    ''' Any value is accepted, including one that moves back to an earlier state.
    ''' </summary>
    Friend Sub SetState(state As DRAVOLIOFloatLifecycleState)
        _state = state
    End Sub

    Private Shared Function ToPublicState(state As DRAVOLIOFloatLifecycleState) As DRAVOLIOFloatState
        Select Case state
            Case DRAVOLIOFloatLifecycleState.Requested
                Return DRAVOLIOFloatState.Requested
            Case DRAVOLIOFloatLifecycleState.Opening
                Return DRAVOLIOFloatState.Opening
            Case DRAVOLIOFloatLifecycleState.Open
                Return DRAVOLIOFloatState.Open
            Case DRAVOLIOFloatLifecycleState.Closing
                Return DRAVOLIOFloatState.Closing
            Case DRAVOLIOFloatLifecycleState.Closed
                Return DRAVOLIOFloatState.Closed
            Case DRAVOLIOFloatLifecycleState.Disposed
                Return DRAVOLIOFloatState.Disposed
            ' Any lifecycle value not listed above is reported as Closed.
            Case Else
                Return DRAVOLIOFloatState.Closed
        End Select
    End Function

    ''' <summary>
    ''' Uses invariant culture so the text comes out the same on every machine's locale.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture,
                             "DRAVOLIOFloatHandle(Id={0}, Generation={1}, FloatKey={2}, OwnerKey={3}, Slot={4}, Layer={5}, Scope={6}, State={7})",
                             Id, Generation, FloatKey, OwnerKey, Slot, Layer, Scope, State)
    End Function

End Class
End Namespace
