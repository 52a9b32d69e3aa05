' Connects a ThemeHost to a Skia control. It gives the theme host a DPI scale when a composition
' needs one, and when the theme host raises Invalidated it asks for a size and layout refresh and
' then a redraw through callbacks supplied by the caller. The DPI scale is taken from the first
' source that yields a usable value: the control's device DPI, the theme context, the ratio of
' surface pixels to client size, and finally 1.0. The constructor subscribes to Invalidated and
' only Dispose unsubscribes, so the theme host keeps a reference to this object until Dispose is
' called.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports Privarex.UI.Theming
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General

Namespace Host

    Friend NotInheritable Class DRAVOLIOSkiaHostThemeCoordinator
        Implements IDisposable

        Private ReadOnly _themeHost As ThemeHost
        Private ReadOnly _sk As SKGLControl
        ''' <summary>
        ''' Missing callbacks are replaced in the constructor, an empty size or a no-op action, so
        ''' later calls need no null checks.
        ''' </summary>
        Private ReadOnly _getSurfaceSizePx As Func(Of SKSizeI)
        Private ReadOnly _invalidate As Action
        Private ReadOnly _requestSizeLayoutRefresh As Action(Of String)

        Private _disposed As Boolean

        Friend Sub New(themeHost As ThemeHost,
                   sk As SKGLControl,
                   getSurfaceSizePx As Func(Of SKSizeI),
                   invalidate As Action,
                   Optional requestSizeLayoutRefresh As Action(Of String) = Nothing)
            If themeHost Is Nothing Then Throw New ArgumentNullException(NameOf(themeHost))
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))

            _themeHost = themeHost
            _sk = sk
            ' An empty size gives zero width and height, so the size-ratio fallback is skipped and
            ' the scale ends at 1.0.
            _getSurfaceSizePx = If(getSurfaceSizePx, Function() SKSizeI.Empty)
            _invalidate = If(invalidate, Sub()
                                         End Sub)
            _requestSizeLayoutRefresh = If(requestSizeLayoutRefresh, Sub(reason As String)
                                                                     End Sub)

            AddHandler _themeHost.Invalidated, AddressOf ThemeHost_Invalidated
        End Sub

        Friend ReadOnly Property ThemeHost As ThemeHost
            Get
                Return _themeHost
            End Get
        End Property

        ''' <summary>
        ''' Passes the call straight to the theme host and still works after Dispose.
        ''' </summary>
        Friend Function TryGetContext() As DRAVOLIOThemeContext
            Return _themeHost.TryGetContext()
        End Function

        ''' <summary>
        ''' Does nothing after Dispose. A failure is logged as diagnostic only and the theme is left
        ''' as it was.
        ''' </summary>
        Friend Sub EnsureForComposition()
            If _disposed Then Exit Sub

            Try
                _themeHost.Ensure(ResolveControlDpiScale())
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "HostTheme.EnsureForComposition",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     "EnsureForComposition")
            End Try
        End Sub

        ''' <summary>
        ''' Unlike EnsureForComposition, this still answers after Dispose and returns 1.0 if
        ''' resolving the scale throws.
        ''' </summary>
        Friend Function GetDpi() As Single
            Try
                Return ResolveControlDpiScale()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "HostTheme.GetDpi",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     "GetDpi")
                Return 1.0F
            End Try
        End Function


        Private Function ResolveControlDpiScale() As Single
            If _sk IsNot Nothing AndAlso Not _sk.IsDisposed Then
                Dim deviceDpi = _sk.DeviceDpi
                If deviceDpi > 0 Then
                    ' Example: a DeviceDpi of 144 gives 144 / 96 = 1.5 before NormalizeDpiScale is
                    ' applied.
                    Return PixelSnap.NormalizeDpiScale(CSng(deviceDpi) / 96.0F)
                End If
            End If

            ' Reached only when the control is missing or disposed, or its DeviceDpi is not
            ' positive.
            Dim safeDpiContext = _themeHost.TryGetContext()
            If safeDpiContext IsNot Nothing Then
                Return DRAVOLIOSkiaViewportTools.SafeDpi(safeDpiContext)
            End If

            Dim surfacePx = _getSurfaceSizePx.Invoke()
            Dim controlW = If(_sk IsNot Nothing, _sk.ClientSize.Width, 0)
            Dim controlH = If(_sk IsNot Nothing, _sk.ClientSize.Height, 0)

            ' Example: a surface 1920 px wide shown in a 1280 px client area gives 1.5. The height
            ' ratio is used only when the width ratio is not available.
            If controlW > 0 AndAlso surfacePx.Width > 0 Then
                Return PixelSnap.NormalizeDpiScale(CSng(surfacePx.Width) / CSng(controlW))
            End If

            If controlH > 0 AndAlso surfacePx.Height > 0 Then
                Return PixelSnap.NormalizeDpiScale(CSng(surfacePx.Height) / CSng(controlH))
            End If

            Return 1.0F
        End Function

        ''' <summary>
        ''' The layout refresh runs before the redraw so the redraw uses the new sizes. Each call
        ''' has its own Try, so a failed refresh still leads to a redraw.
        ''' </summary>
        Private Sub ThemeHost_Invalidated(sender As Object, e As EventArgs)
            Try
                _requestSizeLayoutRefresh.Invoke("ThemeHost.Invalidated")
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "HostTheme.SizeLayoutRefresh",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     "ThemeHost_Invalidated")
            End Try

            Try
                _invalidate.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "HostTheme.Invalidated",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     "ThemeHost_Invalidated")
            End Try
        End Sub

        ''' <summary>
        ''' Only unsubscribes from the theme host. Neither the theme host nor the Skia control is
        ''' disposed here.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True

            Try
                RemoveHandler _themeHost.Invalidated, AddressOf ThemeHost_Invalidated
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "HostTheme.Dispose")
            End Try
        End Sub

    End Class

End Namespace
