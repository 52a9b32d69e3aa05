' Connects the list popup to the float host: it gives the host a name, links to and unlinks from a
' session, and declares a pointer-only input policy. Attaching stores the session and fires the
' opened callback at most once. Detaching stops hover motion, clears hover and scrollbar state,
' cancels any scroll interaction, and fires the closed callback at most once. Keyboard, text and
' Escape input are declined, while a pointer press outside the popup closes it and is swallowed.
Imports System.Windows.Forms
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.General
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components.ListPopup
    Partial Friend NotInheritable Class DRAVOLIODropDownListFloatContent
        Implements IMASFloatContent
        Implements IMASFloatInputPolicy
        Implements IMASFloatRenderableContent
        Implements IMASFloatRoutedInputContent
        Implements IMASFloatPointerMoveChangeAwareContent
        Implements IDisposable

        'Name
        Public ReadOnly Property Name As String Implements IMASFloatContent.Name
            Get
                Return "DropDownListFloatContent"
            End Get
        End Property

        Public Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession
            ' A disposed instance ignores attach, so no session is stored and the opened callback
            ' cannot fire after disposal.
            If _disposed Then Return
            _session = session
            ' A flag guards this call, so attaching a second session does not raise the opened
            ' callback again.
            RaiseOpenedOnce()
        End Sub

        Public Sub DetachSession() Implements IMASFloatContent.DetachSession
            ' Passing True also resets the motion index and progress, so a half-faded highlight
            ' does not carry over to a later attach.
            StopDropDownListContentMotion(True)
            _session = Nothing
            _hoverIndex = -1
            _isOverScrollbar = False
            _scrollDragging = False

            Try
                ' Exceptions from cancelling the scroll interaction are swallowed here, so a
                ' failure at this step does not prevent the closed callback below.
                If _scroll IsNot Nothing Then _scroll.CancelInteraction()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try

            ' Dispose shares the same once-only flag, so detaching and then disposing raises the
            ' closed callback a single time.
            RaiseClosedOnce()
        End Sub

        Public ReadOnly Property AcceptsPointerInput As Boolean Implements IMASFloatInputPolicy.AcceptsPointerInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AcceptsKeyboardInput As Boolean Implements IMASFloatInputPolicy.AcceptsKeyboardInput
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property AcceptsTextInput As Boolean Implements IMASFloatInputPolicy.AcceptsTextInput
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements IMASFloatInputPolicy.CloseOnOutsidePointer
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property SwallowOutsidePointer As Boolean Implements IMASFloatInputPolicy.SwallowOutsidePointer
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CloseOnEscape As Boolean Implements IMASFloatInputPolicy.CloseOnEscape
            Get
                Return False
            End Get
        End Property

    End Class
End Namespace
