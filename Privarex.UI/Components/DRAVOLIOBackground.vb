' Entry point for drawing the app background. It first offers the draw to the surface material
' gateway under the current material key, and falls back to BackgroundPainter's cached rendering
' only when the gateway declines. The palette lives in the painter and the material key lives
' here; a real change to either one invalidates the painter's cache. The With* methods and Refresh
' return the instance so that setup calls can be chained. After Dispose, the setters, Render and
' InvalidateCache do nothing.
Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Rendering
Imports Privarex.UI.Values

Namespace Components
    ''' <summary>
    ''' Canonical app background surface.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOBackground
        Implements IDisposable

        Private ReadOnly _painter As New BackgroundPainter()
        ''' <summary>
        ''' The key is stored normalized. The setter compares keys case-insensitively, so "Auto" and
        ''' "auto" count as the same key.
        ''' </summary>
        Private _surfaceMaterialKey As String = "auto"
        Private _disposed As Boolean

        ''' <summary>
        ''' Shared with callers so they can reach the painter, while this instance still owns it and
        ''' disposes it.
        ''' </summary>
        Friend ReadOnly Property Painter As BackgroundPainter
            Get
                Return _painter
            End Get
        End Property

        Friend Property Palette As DRAVOLIOBackgroundPalette
            Get
                Return _painter.Palette
            End Get
            Set(value As DRAVOLIOBackgroundPalette)
                If _disposed Then Return
                ' An unchanged value returns early so the cached image survives.
                If _painter.Palette = value Then Return

                _painter.Palette = value
                _painter.InvalidateCache()
            End Set
        End Property

        Friend Property SurfaceMaterial As String
            Get
                Return _surfaceMaterialKey
            End Get
            Set(value As String)
                If _disposed Then Return

                ' Normalization runs before the comparison, so differently written keys that
                ' normalize to the same value do not clear the cache.
                Dim normalized = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer _
                    .NormalizeForStorage(value)
                If String.Equals(_surfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If

                _surfaceMaterialKey = normalized
                _painter.InvalidateCache()
            End Set
        End Property

        Friend Shared Function Create() As DRAVOLIOBackground
            Return New DRAVOLIOBackground()
        End Function

        Friend Shared Function [Default]() As DRAVOLIOBackground
            ' A new instance already holds the Default palette, so this WithPalette call returns
            ' early without invalidating anything.
            Return Create().WithPalette(DRAVOLIOBackgroundPalette.Default)
        End Function

        Friend Shared Function WithDefaultPalette() As DRAVOLIOBackground
            Return [Default]()
        End Function

        Friend Function WithPalette(palette As DRAVOLIOBackgroundPalette) As DRAVOLIOBackground
            Me.Palette = palette
            Return Me
        End Function

        Friend Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOBackground
            Me.SurfaceMaterial = materialKey
            Return Me
        End Function

        Friend Function Refresh() As DRAVOLIOBackground
            InvalidateCache()
            Return Me
        End Function

        Friend Sub Render(canvas As SKCanvas,
                          ctx As DRAVOLIOThemeContext,
                          surfaceWidthPx As Integer,
                          surfaceHeightPx As Integer)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return

            ' Sizes are floored at 1, yet a side of 1 px still draws nothing from the painter,
            ' which needs more than 1.
            Dim w = Math.Max(1, surfaceWidthPx)
            Dim h = Math.Max(1, surfaceHeightPx)
            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            ' In this overload the rect always starts at the origin.
            Dim rect As New SKRect(0F, 0F, CSng(w), CSng(h))

            ' When the gateway reports that it drew the surface, the painter is skipped and its
            ' cache is left untouched.
            If DRAVOLIOSurfaceMaterialComponentGateway.TryDrawBackgroundSurface(
                canvas,
                ctx,
                rect,
                _surfaceMaterialKey,
                dpi,
                0F,
                1F,
                3,
                1,
                DRAVOLIOSurfaceFrameStrength.Level1
            ) Then
                Return
            End If

            _painter.Render(canvas, ctx, rect, dpi)
        End Sub

        Friend Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rectPx As SKRect)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' This overload checks the size up front, before the gateway is asked.
            If rectPx.Width <= 1F OrElse rectPx.Height <= 1F Then Return

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            If DRAVOLIOSurfaceMaterialComponentGateway.TryDrawBackgroundSurface(
                canvas,
                ctx,
                rectPx,
                _surfaceMaterialKey,
                dpi,
                0F,
                1F,
                3,
                1,
                DRAVOLIOSurfaceFrameStrength.Level1
            ) Then
                Return
            End If

            _painter.Render(canvas, ctx, rectPx, dpi)
        End Sub

        Friend Sub InvalidateCache()
            If _disposed Then Return
            _painter.InvalidateCache()
        End Sub

        ''' <summary>
        ''' Failures in the painter's disposal go to the exception silencer. Setting the flag first
        ''' keeps a second call from repeating the disposal.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                _painter.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Surfaces\Background\DRAVOLIOBackground.vb", 142)
            End Try
        End Sub
    End Class
End Namespace
