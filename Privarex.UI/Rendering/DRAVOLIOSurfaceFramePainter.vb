' Paints a full surface frame onto a Skia canvas: body fill, then lift, then border. The
' theme-based Draw overloads, taking either an IMASFrameSurfaceTheme or a
' DRAVOLIOSurfaceFrameThemeProfile, build a DRAVOLIOSurfaceFrameSpec through
' DRAVOLIOSurfaceFrameFactory and hand it to the spec overload. That overload sanitizes dpi and
' radius, snaps the rectangle and paints. The TryDrawSwitchable* methods instead route drawing to
' the runtime material surface path, but only while DRAVOLIOSurfaceMaterialRuntimeSwitch is
' active; otherwise they return False without drawing. The shared ScaleBorderSpec converts border
' metrics by dpi and is also used by the premium card painter.
Option Strict On
Option Explicit On

Imports Privarex.UI.Theming
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General


Namespace Rendering


    ''' <summary>Paints design-faithful DRAVOLIO surface frames from theme-resolved body material and border specs.</summary>
    Friend NotInheritable Class DRAVOLIOSurfaceFramePainter
        Implements IDisposable

        ''' <summary>
        ''' Owned border painter, reused for every border this instance draws and released in
        ''' Dispose.
        ''' </summary>
        Private ReadOnly _borderPainter As New DRAVOLIOSurfaceFrameBorderPainter()
        Private _disposed As Boolean

        Friend Sub New()
        End Sub

        Friend Sub Draw(canvas As SkiaSharp.SKCanvas,
                        r As SkiaSharp.SKRect,
                        radius As Single,
                        dpi As Single,
                        surfaceTheme As IMASFrameSurfaceTheme,
                        Optional surfaceStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5,
                        Optional borderStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5)
            ' Short overloads forward with opacity 1.0; both strengths default to Level5.
            Draw(canvas, r, radius, dpi, surfaceTheme, surfaceStrength, borderStrength, 1.0F)
        End Sub

        Friend Sub Draw(canvas As SkiaSharp.SKCanvas,
                        r As SkiaSharp.SKRect,
                        radius As Single,
                        dpi As Single,
                        surfaceTheme As IMASFrameSurfaceTheme,
                        surfaceStrength As DRAVOLIOSurfaceFrameStrength,
                        borderStrength As DRAVOLIOSurfaceFrameStrength,
                        opacity As Single)

            If _disposed Then Return
            If canvas Is Nothing Then Return
            ' A missing theme draws nothing, because the factory needs it to produce the spec.
            If surfaceTheme Is Nothing Then Return
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

            Dim spec As DRAVOLIOSurfaceFrameSpec =
                DRAVOLIOSurfaceFrameFactory.Build(surfaceTheme, surfaceStrength, borderStrength, opacity)
            ' The checks above repeat those in the spec overload, so no spec is built for a
            ' rectangle that would not be drawn.
            Draw(canvas, r, radius, dpi, spec)
        End Sub

        Friend Sub Draw(canvas As SkiaSharp.SKCanvas,
                        r As SkiaSharp.SKRect,
                        radius As Single,
                        dpi As Single,
                        surfaceTheme As DRAVOLIOSurfaceFrameThemeProfile,
                        Optional surfaceStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5,
                        Optional borderStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5)
            Draw(canvas, r, radius, dpi, surfaceTheme, surfaceStrength, borderStrength, 1.0F)
        End Sub

        Friend Sub Draw(canvas As SkiaSharp.SKCanvas,
                        r As SkiaSharp.SKRect,
                        radius As Single,
                        dpi As Single,
                        surfaceTheme As DRAVOLIOSurfaceFrameThemeProfile,
                        surfaceStrength As DRAVOLIOSurfaceFrameStrength,
                        borderStrength As DRAVOLIOSurfaceFrameStrength,
                        opacity As Single)

            If _disposed Then Return
            If canvas Is Nothing Then Return
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

            Dim spec As DRAVOLIOSurfaceFrameSpec =
                DRAVOLIOSurfaceFrameFactory.Build(surfaceTheme, surfaceStrength, borderStrength, opacity)
            Draw(canvas, r, radius, dpi, spec)
        End Sub

        Friend Sub Draw(canvas As SkiaSharp.SKCanvas,
                        r As SkiaSharp.SKRect,
                        radius As Single,
                        dpi As Single,
                        spec As DRAVOLIOSurfaceFrameSpec)

            If _disposed Then Return
            If canvas Is Nothing Then Return
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

            dpi = PixelSnap.SafeDpi(dpi)
            ' Negative radii are floored to 0 before PixelSnap sanitizes them.
            radius = PixelSnap.SafeRadius(Math.Max(0.0F, radius))

            Dim ringMetrics As DRAVOLIOSurfaceInteractionRing.Metrics =
                DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim baseRect As SkiaSharp.SKRect =
                DRAVOLIOSurfaceInteractionRing.SnapBaseRect(r, ringMetrics)

            ' Snapping can shrink the rectangle, so the 1 px minimum is checked again.
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return

            ' Paint order matters: the lift is drawn over the body, and the border last so it
            ' stays visible on top of both.
            DRAVOLIOSurfaceFrameBodyMaterialRenderer.DrawBody(canvas, baseRect, radius, dpi, spec.Body)
            DRAVOLIOSurfaceFrameBodyMaterialRenderer.DrawLift(canvas, baseRect, radius, dpi, spec.Lift)

            ' The border spec is scaled by dpi only here, just before painting.
            _borderPainter.Draw(canvas, baseRect, radius, dpi, ScaleBorderSpec(spec.Border, dpi))
        End Sub

        Friend Function TryDrawSwitchableSurface(canvas As SkiaSharp.SKCanvas,
                                                 ctx As DRAVOLIOThemeContext,
                                                 r As SkiaSharp.SKRect,
                                                 radius As Single,
                                                 dpi As Single,
                                                 consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                 Optional slot As DRAVOLIOSurfaceSlot = DRAVOLIOSurfaceSlot.Root,
                                                 Optional fallbackRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown,
                                                 Optional surfaceStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5,
                                                 Optional borderStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5,
                                                 Optional opacity As Single = 1.0F) As Boolean

            ' Returns False without drawing if disposed, if the runtime switch is off, if canvas
            ' or ctx is missing, or if the rectangle is 1 px or less. The caller then has to draw
            ' the surface another way.
            If _disposed Then Return False
            If Not DRAVOLIOSurfaceMaterialRuntimeSwitch.IsActive Then Return False
            If canvas Is Nothing OrElse ctx Is Nothing Then Return False
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return False

            ' Passes the "auto" material key and Unknown as the second role, and supplies each
            ' strength both as an Integer and as the enum value. The runtime call's result is
            ' returned as is.
            Return DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.TryDrawMaterialSlotSurfaceVisual(
                canvas, ctx, r, consumerKind, slot, "auto",
                dpi, radius, opacity, fallbackRole, DRAVOLIOSurfaceRole.Unknown,
                CInt(surfaceStrength), CInt(borderStrength), surfaceStrength, borderStrength, True)
        End Function

        Friend Function TryDrawSwitchableViewportCardSurface(canvas As SkiaSharp.SKCanvas,
                                                             ctx As DRAVOLIOThemeContext,
                                                             r As SkiaSharp.SKRect,
                                                             radius As Single,
                                                             dpi As Single,
                                                             Optional opacity As Single = 1.0F) As Boolean

            ' Viewport card preset: CardSurface consumer in the Viewport slot, with Card as the
            ' fallback role and Level5 strengths.
            Return TryDrawSwitchableSurface(
                canvas, ctx, r, radius, dpi,
                DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                DRAVOLIOSurfaceSlot.Viewport,
                DRAVOLIOSurfaceRole.Card,
                DRAVOLIOSurfaceFrameStrength.Level5,
                DRAVOLIOSurfaceFrameStrength.Level5,
                opacity)
        End Function

        Friend Function TryDrawSwitchableFloatingPopupSurface(canvas As SkiaSharp.SKCanvas,
                                                              ctx As DRAVOLIOThemeContext,
                                                              r As SkiaSharp.SKRect,
                                                              radius As Single,
                                                              dpi As Single,
                                                              Optional opacity As Single = 1.0F) As Boolean

            ' Floating popup preset: TooltipSurface consumer in the Floating slot, with Popup as
            ' the fallback role and fixed Level5 strengths.
            Return TryDrawSwitchableSurface(
                canvas, ctx, r, radius, dpi,
                DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface,
                DRAVOLIOSurfaceSlot.Floating,
                DRAVOLIOSurfaceRole.Popup,
                DRAVOLIOSurfaceFrameStrength.Level5,
                DRAVOLIOSurfaceFrameStrength.Level5,
                opacity)
        End Function

        ''' <summary>
        ''' The toast preset defaults to Level6 strengths instead of Level5, and callers may
        ''' override them.
        ''' </summary>
        Friend Function TryDrawSwitchableFloatingToastSurface(canvas As SkiaSharp.SKCanvas,
                                                              ctx As DRAVOLIOThemeContext,
                                                              r As SkiaSharp.SKRect,
                                                              radius As Single,
                                                              dpi As Single,
                                                              Optional surfaceStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level6,
                                                              Optional borderStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level6,
                                                              Optional opacity As Single = 1.0F) As Boolean

            Return TryDrawSwitchableSurface(
                canvas, ctx, r, radius, dpi,
                DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface,
                DRAVOLIOSurfaceSlot.Floating,
                DRAVOLIOSurfaceRole.Toast,
                surfaceStrength,
                borderStrength,
                opacity)
        End Function

        ''' <summary>
        ''' Multiplies each metric by the sanitized dpi and floors it so thin strokes stay visible.
        ''' For example, an outer stroke of 1 at dpi 1.5 becomes 1.5, and an inner stroke of 0.25 at
        ''' dpi 1 is raised to 0.5. Blur is only floored at 0.
        ''' </summary>
        Friend Shared Function ScaleBorderSpec(spec As DRAVOLIOSurfaceFrameBorderSpec, dpi As Single) As DRAVOLIOSurfaceFrameBorderSpec
            dpi = PixelSnap.SafeDpi(dpi)
            spec.OuterStrokePx = Math.Max(0.55F, spec.OuterStrokePx * dpi)
            spec.InnerStrokePx = Math.Max(0.5F, spec.InnerStrokePx * dpi)
            spec.HairlineStrokePx = Math.Max(0.6F, spec.HairlineStrokePx * dpi)
            spec.GlowStrokePx = Math.Max(0.55F, spec.GlowStrokePx * dpi)
            spec.InnerInsetPx = Math.Max(0.5F, spec.InnerInsetPx * dpi)
            spec.GlowBlurSigmaPx = Math.Max(0.0F, spec.GlowBlurSigmaPx * dpi)
            Return spec
        End Function

        ''' <summary>
        ''' Safe to call repeatedly. Any exception from disposing the border painter is swallowed,
        ''' and the flag is set first so Draw stops immediately.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            Try : _borderPainter.Dispose() : Catch ex As System.Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
        End Sub

    End Class

End Namespace
