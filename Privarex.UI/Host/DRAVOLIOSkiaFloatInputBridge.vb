' Routes pointer, keyboard, text and IME input from the host to an optional DRAVOLIOFloatRuntime,
' resolving a DRAVOLIOThemeContext from the ThemeHost for each routed call. The host is fixed at
' construction, while the runtime can be attached, replaced or cleared at any time. With no
' runtime, every query and route reports not handled. Each routing method checks for a runtime,
' asks TryGetContext for a context, and calls into the runtime only when both exist. Exceptions
' from the runtime or the host are handed to DRAVOLIOExceptionSilencer and turned into a False or
' NotHandled result.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports SkiaSharp

Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Theming

Namespace Host

    Friend NotInheritable Class DRAVOLIOSkiaFloatInputBridge
        ''' <summary>
        ''' Source of the theme context. It is required and never replaced, so TryGetContext calls
        ''' it without a null check.
        ''' </summary>
        Private ReadOnly _host As ThemeHost
        ''' <summary>
        ''' Current runtime, or Nothing. Every method reads it first and treats Nothing as having no
        ''' floats.
        ''' </summary>
        Private _runtime As DRAVOLIOFloatRuntime

        Friend Sub New(host As ThemeHost)
            If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))
            _host = host
        End Sub

        Friend Sub AttachRuntime(runtime As DRAVOLIOFloatRuntime)
            ' Nothing is accepted here and has the same effect as ClearRuntime.
            _runtime = runtime
        End Sub

        Friend Sub ClearRuntime()
            _runtime = Nothing
        End Sub

        Friend Sub HostLostFocus()
            ' Only the runtime is needed here; no theme context is resolved for a focus loss.
            If _runtime IsNot Nothing Then
                Try
                    _runtime.HostLostFocus()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.HostLostFocus", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(HostLostFocus))
                End Try
            End If
        End Sub

        Friend Function HasInteractiveFloat() As Boolean
            Try
                ' AndAlso keeps the runtime from being called when none is attached. A throw from
                ' the runtime reads as no interactive float.
                Return _runtime IsNot Nothing AndAlso _runtime.HasInteractiveFloat()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.HasInteractiveFloat", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(HasInteractiveFloat))
                Return False
            End Try
        End Function

        Friend Function HasBlockingFloat() As Boolean
            Try
                ' Follows the same pattern as HasInteractiveFloat: a failure inside the runtime
                ' reports False rather than a blocking float.
                Return _runtime IsNot Nothing AndAlso _runtime.HasBlockingFloat()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.HasBlockingFloat", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(HasBlockingFloat))
                Return False
            End Try
        End Function

        Friend Function IsPointerOwnedByFloat(ptPx As SKPoint) As Boolean
            If _runtime Is Nothing Then Return False
            ' The context is fetched outside the Try because TryGetContext already swallows its
            ' own failures and returns Nothing.
            Dim context As DRAVOLIOThemeContext = TryGetContext()
            If context Is Nothing Then Return False
            Try
                Return _runtime.IsPointerOwnedByFloat(context, ptPx)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.IsPointerOwnedByFloat", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(IsPointerOwnedByFloat))
                Return False
            End Try
        End Function

        Friend Function RoutePointerMove(ptPx As SKPoint) As DRAVOLIOFloatPointerMoveRoutingResult
            ' Move routing returns a result object rather than a Boolean, so each not-handled path
            ' builds one through NotHandled().
            If _runtime Is Nothing Then Return DRAVOLIOFloatPointerMoveRoutingResult.NotHandled()
            Dim context As DRAVOLIOThemeContext = TryGetContext()
            If context Is Nothing Then Return DRAVOLIOFloatPointerMoveRoutingResult.NotHandled()
            Try
                Return _runtime.RoutePointerMove(context, ptPx)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.PointerMove", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RoutePointerMove))
                Return DRAVOLIOFloatPointerMoveRoutingResult.NotHandled()
            End Try
        End Function

        Friend Function RoutePointerDown(ptPx As SKPoint, button As MouseButtons) As Boolean
            If _runtime Is Nothing Then Return False
            Dim context As DRAVOLIOThemeContext = TryGetContext()
            If context Is Nothing Then Return False
            Try
                Return _runtime.RoutePointerDown(context, ptPx, button)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.PointerDown", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RoutePointerDown))
                Return False
            End Try
        End Function

        Friend Function RoutePointerUp(ptPx As SKPoint, button As MouseButtons) As Boolean
            If _runtime Is Nothing Then Return False
            Dim context As DRAVOLIOThemeContext = TryGetContext()
            If context Is Nothing Then Return False
            Try
                Return _runtime.RoutePointerUp(context, ptPx, button)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.PointerUp", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RoutePointerUp))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The wheel delta is forwarded exactly as received; no scaling or sign change happens in
        ''' this bridge.
        ''' </summary>
        Friend Function RoutePointerWheel(ptPx As SKPoint, delta As Integer) As Boolean
            If _runtime Is Nothing Then Return False
            Dim context As DRAVOLIOThemeContext = TryGetContext()
            If context Is Nothing Then Return False
            Try
                Return _runtime.RoutePointerWheel(context, ptPx, delta)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.PointerWheel", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RoutePointerWheel))
                Return False
            End Try
        End Function

        Friend Function RouteKeyDown(keyCode As Keys) As Boolean
            ' Keys are routed with the context too, so a key press is reported as not handled
            ' whenever no context is available, even when a runtime is attached.
            If _runtime Is Nothing Then Return False
            Dim context As DRAVOLIOThemeContext = TryGetContext()
            If context Is Nothing Then Return False
            Try
                Return _runtime.RouteKeyDown(context, keyCode)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.KeyDown", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RouteKeyDown))
                Return False
            End Try
        End Function

        Friend Function RouteKeyUp(keyCode As Keys) As Boolean
            If _runtime Is Nothing Then Return False
            Dim context As DRAVOLIOThemeContext = TryGetContext()
            If context Is Nothing Then Return False
            Try
                Return _runtime.RouteKeyUp(context, keyCode)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.KeyUp", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RouteKeyUp))
                Return False
            End Try
        End Function

        Friend Function RouteTextInput(text As String) As Boolean
            If _runtime Is Nothing Then Return False
            Dim context As DRAVOLIOThemeContext = TryGetContext()
            If context Is Nothing Then Return False
            Try
                ' A Nothing text is passed on as String.Empty, so the runtime always receives a
                ' non-null string.
                Return _runtime.RouteTextInput(context, If(text, String.Empty))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.TextInput", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RouteTextInput))
                Return False
            End Try
        End Function

        Friend Function RouteWin32ImeMessage(m As Message) As Boolean
            If _runtime Is Nothing Then Return False
            Dim context As DRAVOLIOThemeContext = TryGetContext()
            If context Is Nothing Then Return False
            Try
                ' The WinForms Message is unpacked into its window handle, message id and both
                ' parameters, so the runtime receives the raw Win32 values rather than the Message
                ' structure.
                Return _runtime.RouteWin32ImeMessage(context, m.HWnd, m.Msg, m.WParam, m.LParam)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.Win32ImeMessage", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RouteWin32ImeMessage))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Turns any exception from ThemeHost.TryGetContext into Nothing, which each routing method
        ''' treats as not handled.
        ''' </summary>
        Private Function TryGetContext() As DRAVOLIOThemeContext
            Try
                Return _host.TryGetContext()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.TryGetContext", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(TryGetContext))
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
