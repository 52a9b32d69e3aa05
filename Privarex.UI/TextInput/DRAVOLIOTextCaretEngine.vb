' Drives caret blinking. Update is polled with the focus state, flips visibility once at least 530
' ms have passed since the last flip or Reset, and returns True whenever the caller should redraw
' the caret. Reset shows the caret and restarts the interval.
Imports Privarex.UI.Timing

Namespace TextInput
    Friend NotInheritable Class DRAVOLIOTextCaretEngine
        Public Sub New()
            _visible = True
        End Sub

#Region "Properties"
        Friend ReadOnly Property IsVisible As Boolean
            Get
                Return _visible
            End Get
        End Property
        Private _visible As Boolean
#End Region

#Region "State"
        Private _lastTick As Integer
#End Region

#Region "Public"
        Friend Sub Reset()
            _visible = True
            _lastTick = DRAVOLIOInteractionClock.TickCount()
        End Sub
        Friend Sub Hide()
            _visible = False
        End Sub
        ''' <summary>
        ''' Returns whether visibility may have changed. Without focus the caret is hidden and the
        ''' previous visibility is returned, so only the first unfocused call after a visible state
        ''' reports a change.
        ''' </summary>
        Friend Function Update(hasFocus As Boolean) As Boolean
            If Not hasFocus Then
                Dim prev As Boolean = _visible
                _visible = False
                Return prev
            End If

            Dim now As Integer = DRAVOLIOInteractionClock.TickCount()
            Dim delta As Integer = now - _lastTick

            If delta < 0 Then
                _lastTick = now
                _visible = True
                Return True
            End If

            If delta >= BLINK_MS Then
                _visible = Not _visible
                _lastTick = now
                Return True
            End If

            Return False
        End Function
#End Region

#Region "Const"
        Private Const BLINK_MS As Integer = 530
#End Region
    End Class
End Namespace
