' Forwards pointer events from the host to delegates that one owner registers through
' AttachRouter, and returns whether the router handled each event. Each forwarder returns False
' when its delegate is missing, and an exception from a delegate goes to DRAVOLIOExceptionSilencer
' before the forwarder returns False. A capture flag is set when PointerDown is handled. It is
' cleared by PointerUp, PointerLeave, PointerCancel, ClearCapture, and by attaching or clearing a
' router. The bridge only stores that flag and exposes it through IsCaptured; routing itself does
' not depend on it.
Option Strict On
Option Explicit On

Imports System
Imports System.Windows.Forms
Imports Privarex.UI.Diagnostics

Namespace Host

    ''' <summary>
    ''' Bridges DRAVOLIOSkiaHost input into the composition router while preserving
    ''' the host's existing single-control mouse/pointer capture rules through
    ''' the router-owned composition capture flag.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSkiaCompositionInputBridge

        ''' <summary>
        ''' Compared by reference in ClearRouter(owner), so a clear from anyone but the current
        ''' owner is ignored.
        ''' </summary>
        Private _owner As Object
        Private _pointerDown As Func(Of Integer, Integer, MouseButtons, Boolean)
        Private _pointerMove As Func(Of Integer, Integer, Boolean)
        Private _pointerUp As Func(Of Integer, Integer, MouseButtons, Boolean)
        Private _pointerWheel As Func(Of Integer, Integer, Integer, Boolean)
        Private _pointerLeave As Func(Of Boolean)
        Private _pointerCancel As Func(Of Boolean)
        Private _captured As Boolean


        Friend ReadOnly Property IsCaptured As Boolean
            Get
                Return _captured
            End Get
        End Property

        ''' <summary>
        ''' Replaces any current router without checking its owner and resets capture. A delegate
        ''' may be Nothing; its event then returns False, except that cancel falls back to leave.
        ''' </summary>
        Friend Sub AttachRouter(owner As Object,
                          pointerDown As Func(Of Integer, Integer, MouseButtons, Boolean),
                          pointerMove As Func(Of Integer, Integer, Boolean),
                          pointerUp As Func(Of Integer, Integer, MouseButtons, Boolean),
                          pointerWheel As Func(Of Integer, Integer, Integer, Boolean),
                          pointerLeave As Func(Of Boolean),
                          pointerCancel As Func(Of Boolean))

            If owner Is Nothing Then
                Throw New ArgumentNullException(NameOf(owner))
            End If

            _owner = owner
            _pointerDown = pointerDown
            _pointerMove = pointerMove
            _pointerUp = pointerUp
            _pointerWheel = pointerWheel
            _pointerLeave = pointerLeave
            _pointerCancel = pointerCancel
            _captured = False

        End Sub

        ''' <summary>
        ''' Example: A attaches, then B attaches; a later ClearRouter(A) does nothing, so B's router
        ''' stays in place.
        ''' </summary>
        Friend Sub ClearRouter(owner As Object)
            If owner Is Nothing Then
                Return
            End If

            If Not ReferenceEquals(_owner, owner) Then
                Return
            End If

            ClearRouter()
        End Sub

        ''' <summary>
        ''' Clears everything unconditionally, whoever attached.
        ''' </summary>
        Friend Sub ClearRouter()
            _owner = Nothing
            _pointerDown = Nothing
            _pointerMove = Nothing
            _pointerUp = Nothing
            _pointerWheel = Nothing
            _pointerLeave = Nothing
            _pointerCancel = Nothing
            _captured = False
        End Sub


        ''' <summary>
        ''' Drops capture without telling the router.
        ''' </summary>
        Friend Sub ClearCapture()
            _captured = False
        End Sub

        Friend Function PointerDown(xPx As Integer, yPx As Integer, button As MouseButtons) As Boolean
            If _pointerDown Is Nothing Then
                Return False
            End If

            Try

                Dim handled = _pointerDown(xPx, yPx, button)
                ' Only a handled press captures. An unhandled or failing press leaves the flag as
                ' it was.
                If handled Then
                    _captured = True
                End If

                Return handled

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                     ex,
                     "RootInput.Composition.PointerDown")
                Return False
            End Try

        End Function

        Friend Function PointerMove(xPx As Integer, yPx As Integer) As Boolean
            If _pointerMove Is Nothing Then
                Return False
            End If

            Try
                ' Moves never change capture.
                Return _pointerMove(xPx, yPx)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Composition.PointerMove")
                Return False
            End Try

        End Function

        Friend Function PointerUp(xPx As Integer, yPx As Integer, button As MouseButtons) As Boolean
            If _pointerUp Is Nothing Then
                Return False
            End If

            Try
                Return _pointerUp(xPx, yPx, button)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                     ex,
                    "RootInput.Composition.PointerUp")
                Return False
            Finally
                ' Finally clears capture whether the release was handled, unhandled or threw. The
                ' early return above sits outside the Try, so with no up delegate, capture stays
                ' set.
                _captured = False
            End Try

        End Function

        Friend Function PointerWheel(xPx As Integer, yPx As Integer, delta As Integer) As Boolean
            If _pointerWheel Is Nothing Then
                Return False
            End If

            Try
                ' Wheel events never change capture.
                Return _pointerWheel(xPx, yPx, delta)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                     ex,
                    "RootInput.Composition.PointerWheel")
                Return False
            End Try

        End Function

        Friend Function PointerLeave() As Boolean
            If _pointerLeave Is Nothing Then
                Return False
            End If

            Try
                Return _pointerLeave()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Composition.PointerLeave")
                Return False
            Finally
                ' Leaving clears capture in every case that reaches the Try, just like PointerUp.
                _captured = False
            End Try

        End Function

        Friend Function PointerCancel() As Boolean
            ' The delegate checks sit inside the Try, so Finally clears capture even when no
            ' delegates are registered.
            Try
                If _pointerCancel IsNot Nothing Then
                    Return _pointerCancel()
                End If

                If _pointerLeave IsNot Nothing Then
                    Return _pointerLeave()
                End If

                Return False

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                   ex,
                   "RootInput.Composition.PointerCancel")
                Return False
            Finally
                _captured = False
            End Try

        End Function
    End Class

End Namespace
