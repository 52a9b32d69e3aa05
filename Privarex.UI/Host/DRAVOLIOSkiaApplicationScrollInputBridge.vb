' Forwards pointer events from the root input layer to a set of delegates registered by a single
' owner, and tracks whether a press started a capture. AttachRouter stores the owner and its
' delegates. Each Pointer method calls the matching delegate and reports whether it handled the
' event. ClearRouter drops them all. When a delegate is Nothing the call reports False, and an
' exception thrown by a delegate is passed to DRAVOLIOExceptionSilencer and also reported as
' False. A handled press raises the local capture flag; release, leave, cancel, attach and clear
' lower it.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports Privarex.UI.Diagnostics

Namespace Host
Friend NotInheritable Class DRAVOLIOSkiaApplicationScrollInputBridge

    ''' <summary>
    ''' Identity of whoever attached the current delegates. It is compared by reference so that only
    ''' this owner can detach them through ClearRouter(owner).
    ''' </summary>
    Private _owner As Object

    Private _pointerDown As Func(Of Integer, Integer, MouseButtons, Boolean)
    Private _pointerMove As Func(Of Integer, Integer, Boolean)
    Private _pointerUp As Func(Of Integer, Integer, MouseButtons, Boolean)
    Private _pointerWheel As Func(Of Integer, Integer, Integer, Boolean)
    Private _pointerLeave As Func(Of Boolean)
    Private _pointerCancel As Func(Of Boolean)
    Private _wantsPointer As Func(Of Integer, Integer, Boolean)
    Private _hasCapture As Func(Of Boolean)

    ''' <summary>
    ''' Fallback capture state read by IsCaptured when no hasCapture delegate is attached or that
    ''' delegate throws. Only a handled PointerDown sets it to True.
    ''' </summary>
    Private _captured As Boolean

    Friend ReadOnly Property IsCaptured As Boolean
        Get
            ' The owner's own capture answer wins. The local flag is consulted only when that
            ' delegate is missing or fails.
            If (_hasCapture IsNot Nothing) Then
                Try
                    Return _hasCapture.Invoke()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.ApplicationScroll.HasCapture", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(IsCaptured))
                End Try
            End If

            Return _captured
        End Get
    End Property

    Friend Sub AttachRouter(owner As Object,
                            pointerDown As Func(Of Integer, Integer, MouseButtons, Boolean),
                            pointerMove As Func(Of Integer, Integer, Boolean),
                            pointerUp As Func(Of Integer, Integer, MouseButtons, Boolean),
                            pointerWheel As Func(Of Integer, Integer, Integer, Boolean),
                            pointerLeave As Func(Of Boolean),
                            pointerCancel As Func(Of Boolean),
                            wantsPointer As Func(Of Integer, Integer, Boolean),
                            hasCapture As Func(Of Boolean))

        ' Only the owner is required; any delegate may be Nothing, and the matching method then
        ' returns False. A second attach replaces the previous owner and delegates without
        ' checking who held them.
        If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))

        _owner = owner
        _pointerDown = pointerDown
        _pointerMove = pointerMove
        _pointerUp = pointerUp
        _pointerWheel = pointerWheel
        _pointerLeave = pointerLeave
        _pointerCancel = pointerCancel
        _wantsPointer = wantsPointer
        _hasCapture = hasCapture
        ' A fresh router starts uncaptured, so a flag left over from the previous owner cannot
        ' show up in IsCaptured.
        _captured = False
    End Sub

    Friend Sub ClearRouter(owner As Object)
        If owner Is Nothing Then Return
        ' An owner that a later AttachRouter has replaced returns here, so it cannot tear down the
        ' newer owner's delegates.
        If Not ReferenceEquals(_owner, owner) Then Return

        ClearRouter()
    End Sub

    ''' <summary>
    ''' Unconditional reset for callers that do not need the owner check; it also lowers the local
    ''' capture flag.
    ''' </summary>
    Friend Sub ClearRouter()
        _owner = Nothing
        _pointerDown = Nothing
        _pointerMove = Nothing
        _pointerUp = Nothing
        _pointerWheel = Nothing
        _pointerLeave = Nothing
        _pointerCancel = Nothing
        _wantsPointer = Nothing
        _hasCapture = Nothing
        _captured = False
    End Sub

    Friend Function WantsPointer(xPx As Integer, yPx As Integer) As Boolean
        If _wantsPointer Is Nothing Then Return False

        Try
            Return _wantsPointer(xPx, yPx)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.ApplicationScroll.WantsPointer", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(WantsPointer))
            Return False
        End Try
    End Function

    Friend Function PointerDown(xPx As Integer, yPx As Integer, button As MouseButtons) As Boolean
        ' With no delegate attached, or when the delegate throws, _captured keeps whatever value
        ' it had.
        If _pointerDown Is Nothing Then Return False

        Try
            Dim handled As Boolean = _pointerDown(xPx, yPx, button)
            ' Capture starts only when the delegate claims the press. A False return leaves
            ' IsCaptured reporting the previous flag or the owner's own answer.
            If handled Then
                _captured = True
            End If
            Return handled
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.ApplicationScroll.PointerDown", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(PointerDown))
            Return False
        End Try
    End Function

    Friend Function PointerMove(xPx As Integer, yPx As Integer) As Boolean
        If _pointerMove Is Nothing Then Return False

        Try
            Return _pointerMove(xPx, yPx)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.ApplicationScroll.PointerMove", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(PointerMove))
            Return False
        End Try
    End Function

    Friend Function PointerUp(xPx As Integer, yPx As Integer, button As MouseButtons) As Boolean
        ' This early return sits before the Try, so with no up delegate the Finally does not run
        ' and _captured keeps its value.
        If _pointerUp Is Nothing Then Return False

        Try
            Return _pointerUp(xPx, yPx, button)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.ApplicationScroll.PointerUp", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(PointerUp))
            Return False
        Finally
            ' Runs whether the delegate returns True, returns False or throws, so any release ends
            ' local capture once an up delegate is attached.
            _captured = False
        End Try
    End Function

    Friend Function PointerWheel(xPx As Integer, yPx As Integer, delta As Integer) As Boolean
        If _pointerWheel Is Nothing Then Return False

        Try
            Return _pointerWheel(xPx, yPx, delta)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.ApplicationScroll.PointerWheel", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(PointerWheel))
            Return False
        End Try
    End Function

    Friend Function PointerLeave() As Boolean
        Try
            ' The null check is inside the Try, so the Finally clears capture even when no leave
            ' delegate is attached.
            If _pointerLeave IsNot Nothing Then
                Return _pointerLeave()
            End If

            Return False
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.ApplicationScroll.PointerLeave", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(PointerLeave))
            Return False
        Finally
            _captured = False
        End Try
    End Function

    Friend Function PointerCancel() As Boolean
        Try
            ' Cancel prefers its own delegate and falls back to the leave delegate; at most one of
            ' them runs.
            If _pointerCancel IsNot Nothing Then
                Return _pointerCancel()
            End If

            If _pointerLeave IsNot Nothing Then
                Return _pointerLeave()
            End If

            Return False
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.ApplicationScroll.PointerCancel", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(PointerCancel))
            Return False
        Finally
            ' As with leave, cancel always ends local capture, including when neither delegate is
            ' attached.
            _captured = False
        End Try
    End Function

End Class
End Namespace
