Imports System
Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Scroll
Imports Privarex.UI.Scroll.Theming
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Architecture

Namespace Scroll
''' <summary>
''' Pure SkiaSharp painter for a two-button scrollbar.
'''
''' Visual goals:
'''  - A "pill channel" background covering the arrow buttons and the track.
'''  - A gradient thumb capsule with a thin rim.
'''  - Hover/pressed feedback on the thumb comes from the shared interaction resolver.
'''
''' Render order:
'''   channel → feathered rim → arrow caps → arrow glyphs → thumb fill → interaction overlay → thumb rim
'''
''' Also draws small arrow glyphs for up/down parts so the control reads as scrollbar buttons.
''' </summary>
Friend NotInheritable Class ScrollbarPainter
    Implements IDisposable

    ' Resolved scroll bar contract.
    Private ReadOnly _contract As DRAVOLIOResolvedComponentContract

    ' Render scope that checks the layers the painter uses.
    Private ReadOnly _scope As DRAVOLIOContractRenderScope

    ' Shared scroll metrics.
    Private ReadOnly _metrics As ScrollMetrics

    ''' <summary>
    ''' Replaced by UpdateThemeContext, so Paint reads the theme from whichever context was set
    ''' last.
    ''' </summary>
    Private _ctx As DRAVOLIOThemeContext
    ''' <summary>
    ''' Set only by Dispose. After that, Paint and UpdateThemeContext return without doing anything.
    ''' </summary>
    Private _disposed As Boolean

    Friend Sub New(ByVal metrics As ScrollMetrics,
                   ByVal ctx As DRAVOLIOThemeContext,
                   ByVal contract As DRAVOLIOResolvedComponentContract)
        If metrics Is Nothing Then Throw New ArgumentNullException(NameOf(metrics))
        If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

        _metrics = metrics
        _ctx = ctx
        _contract = contract
        ' Declares the Surface, Hover and Pressed layers. The RequireAnyLayer check in Paint names
        ' the same three, so keep both lists in step.
        _scope = DRAVOLIOArchitectureRuntime.CreateRenderScope("ScrollbarPainter", _contract, DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed)
    End Sub

    ' --- Fast‑path theme context update (avoids rebuilding the painter on theme changes) ---
    Friend Sub UpdateThemeContext(ByVal ctx As DRAVOLIOThemeContext)
        ' A null context is ignored and the previous one stays in use.
        If _disposed OrElse ctx Is Nothing Then Exit Sub
        If ReferenceEquals(_ctx, ctx) Then Exit Sub
        _ctx = ctx
    End Sub

    ''' <summary>
    ''' Returns without drawing when disposed, when the canvas is null, when the track or thumb rect
    ''' is empty, when the theme or its Scroll family is missing, or when thickness is not positive.
    ''' </summary>
    Friend Sub Paint(ByVal canvas As SKCanvas,
                     ByVal dpi As Single,
                     ByVal geo As ScrollbarLayout.Geometry,
                     ByVal state As ScrollbarController.State,
                     ByVal isHover As Boolean)

        If _disposed Then Exit Sub
        If canvas Is Nothing Then Exit Sub
        ' An empty thumb suppresses the whole bar, not just the thumb.
        If geo.TrackRect.IsEmpty OrElse geo.ThumbRect.IsEmpty Then Exit Sub

        _scope.RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed)

        ' Sanitised once here. Every dpi-based size below uses this value.
        dpi = PixelSnap.SafeDpi(dpi)

        Dim theme = _ctx.Theme
        If theme Is Nothing Then Exit Sub

        Dim sc = DRAVOLIOAppThemeContracts.Families(theme).Scroll
        If sc Is Nothing Then Exit Sub

        ' Thickness comes straight from the layout geometry.
        Dim thickness = geo.Thickness
        If thickness <= 0F Then Exit Sub

        ' =====================================================================
        ' 1) Theme colors
        ' =====================================================================
        Dim chTop = sc.Channel.Top
        Dim chBottom = sc.Channel.Bottom

        ' Channel rim recipe:
        '   an edge band in RimEdgeRgb @ ChannelRimAlpha that fades to
        '   rgba(edgeRgb, 0) toward the inside of the channel.
        Dim channelRimEdge = sc.Channel.RimEdgeRgb.WithAlpha(sc.Metrics.ChannelRimAlpha)
        ' This is the edge colour's RGB with zero alpha, so only opacity changes along each band
        ' and no other hue is mixed in midway.
        Dim channelRimZero = sc.Channel.RimEdgeRgb.WithAlpha(CByte(0)) ' transparent tail at each band's end

        Dim capTop = sc.Cap.Top
        Dim capBottom = sc.Cap.Bottom

        Dim thumbTop = sc.Thumb.Top
        Dim thumbBottom = sc.Thumb.Bottom
        ' ThumbRimAlpha replaces whatever alpha RimRgb carries. The arrow ink below is derived
        ' from this colour too.
        Dim thumbRingC0 = sc.Thumb.RimRgb.WithAlpha(sc.Metrics.ThumbRimAlpha)

        Dim thumbState = ResolveThumbState(state, isHover)
        Dim thumbInteraction = DRAVOLIOInteractionResolver.Build(_contract, thumbState, theme, DRAVOLIOVisualInteractionIntent.Normal)
        ' Recolours thumbInteraction in place through ByRef. It has to run before the overlay is
        ' drawn in step 5-b.
        ApplyThumbInteractionColors(thumbInteraction, DRAVOLIOAppThemeContracts.Foundation(theme).Interaction, thumbState)

        ' =================================================================
        ' 2) Arrow-button states.
        '    • Normal → base ink
        '    • Hovered → ink mixed toward white
        '    • Pressed → ink mixed toward black and shifted down slightly
        ' =================================================================
        Dim upState = PartState(ScrollbarController.Part.UpArrow, state, isHover)
        Dim downState = PartState(ScrollbarController.Part.DownArrow, state, isHover)

        ' =====================================================================
        ' 3) Pixel-snapped part rectangles. The channel covers the up button,
        '    the track and the down button.
        ' =====================================================================
        Dim upRectPx = PixelSnap.SnapRectHalf(geo.UpRect)
        Dim chRectPx = PixelSnap.SnapRectHalf(geo.TrackRect)
        Dim downRectPx = PixelSnap.SnapRectHalf(geo.DownRect)
        Dim thumbRectPx = PixelSnap.SnapRectHalf(geo.ThumbRect)

        ' Bounding box of both buttons and the track, which Union3 snaps again. An empty box means
        ' nothing is drawn.
        Dim chUpDownRectPx = Union3(upRectPx, chRectPx, downRectPx)
        If chUpDownRectPx.IsEmpty Then Exit Sub
        ' The channel and the thumb take their radii from different resolvers, so their corners
        ' can differ.
        Dim rCh = PixelSnap.SafeRadius(DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, chUpDownRectPx, dpi))
        Dim ir = PixelSnap.SafeRadius(DRAVOLIORadiusResolver.ResolveInteractionPx(_contract, thumbRectPx, dpi))
        ' The rim stroke is 6 % of thickness and never under 1 px: thickness 10 gives 1, thickness
        ' 25 gives 1.5.
        Dim strokePx = Math.Max(1.0F, thickness * 0.06F)
        ' =====================================================================
        ' 4) Channel background
        '    The cap surfaces reach a little into the track; their inner edges
        '    are passed as the join positions of the channel path.
        ' =====================================================================
        Dim capsuleToChannel = Math.Max(2.0F * dpi, thickness * 0.26F)
        ' Caps are widened toward the track only. Their outer edges stay on the button rects.
        Dim upSurfaceRect = New SKRect(upRectPx.Left, upRectPx.Top, upRectPx.Right, upRectPx.Bottom + capsuleToChannel)
        Dim downSurfaceRect = New SKRect(downRectPx.Left, downRectPx.Top - capsuleToChannel, downRectPx.Right, downRectPx.Bottom)
        upSurfaceRect = PixelSnap.SnapRectHalf(upSurfaceRect)
        downSurfaceRect = PixelSnap.SnapRectHalf(downSurfaceRect)

        ' With zero pinch depth and span, every pinch curve lies on the straight side, so the
        ' channel comes out as a plain rounded rectangle.
        Using chPath = BuildChannelPathWithConcaveJoins(chUpDownRectPx, rCh, upSurfaceRect.Bottom, downSurfaceRect.Top, 0F, 0F)
            ' Opaque channel body with a vertical gradient.
            Using chShader = SKShader.CreateLinearGradient(
                                 New SKPoint(chUpDownRectPx.Left, chUpDownRectPx.Top),
                                 New SKPoint(chUpDownRectPx.Left, chUpDownRectPx.Bottom),
                                 New SKColor() {chTop, chBottom},
                                 New Single() {0F, 1F}, SKShaderTileMode.Clamp)
                Using chPaint As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Fill,
                                                   .Shader = chShader}
                    canvas.DrawPath(chPath, chPaint)
                End Using
            End Using

            ' Feathered rim bands — inset from the edges and layered on top of
            ' the channel before the caps and the thumb are drawn.
            DrawFeatheredRim(canvas, chUpDownRectPx, chPath, dpi, thickness, channelRimEdge, channelRimZero)

            ' ----------------------------------------------------------------
            ' Caps and arrows — clipped to the pill channel so they respect
            ' the channel's rounded outer ends.
            ' ----------------------------------------------------------------
            Dim cSave = canvas.Save()

            ' Anti-aliased clip. The save count taken just above is restored after the arrows, so
            ' the thumb is drawn unclipped.
            Call canvas.ClipPath(chPath, SKClipOperation.Intersect, True)

            DrawArcCapConcave(canvas, upSurfaceRect, True, dpi, thickness, capTop, capBottom)
            DrawArcCapConcave(canvas, downSurfaceRect, False, dpi, thickness, capTop, capBottom)

            ' Arrow ink matches the thumb palette instead of a fixed white alpha.
            Dim baseInkForContent = thumbRingC0.WithAlpha(CByte(185))
            ' Directional arrows next. Up points to the up arrow and
            ' down points at the down arrow.
            DrawArrowGlyph(canvas, upRectPx, True, dpi, upState, baseInkForContent)
            DrawArrowGlyph(canvas, downRectPx, False, dpi, downState, baseInkForContent)

            ' Removes the clip. Anything drawn after this can extend past the channel outline.
            canvas.RestoreToCount(cSave)
        End Using

        ' ============================================================
        ' 5) Thumb capsule — vertical gradient fill with the
        '    interaction radius.
        ' ============================================================
        Using tShader = SKShader.CreateLinearGradient(
                            New SKPoint(thumbRectPx.Left, thumbRectPx.Top),
                            New SKPoint(thumbRectPx.Left, thumbRectPx.Bottom),
                            New SKColor() {thumbTop, thumbBottom},
                            New Single() {0F, 1F}, SKShaderTileMode.Clamp)
            Using tPaint As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Fill,
                                               .Shader = tShader}
                ' Drawn after the channel block so the thumb sits over the track, rim and caps.
                canvas.DrawRoundRect(thumbRectPx, ir, ir, tPaint)
            End Using
        End Using

        ' ============================================================
        ' 5‑b) Foundation interaction overlay, drawn only when the
        '      resolved overlay enables a fill or a ring.
        ' ============================================================
        If thumbInteraction.FillEnabled OrElse thumbInteraction.RingEnabled Then
            ' Drawn between the fill and the rim so the rim stays on top of any hover or pressed
            ' tint.
            DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, thumbRectPx, ir, thumbInteraction, dpi, -1.0F, -1.0F, strokePx / dpi, strokePx)
        End If

        ' Last layer. It uses the same radius as the fill so the stroke follows its outline.
        Using rimPaint As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Stroke,
                                                .Color = thumbRingC0, .StrokeWidth = strokePx}
            canvas.DrawRoundRect(thumbRectPx, ir, ir, rimPaint)
        End Using
    End Sub

    ''' <summary>
    ''' Dragging, or a press on the thumb, wins over hover and stays Pressed even when isHover is
    ''' False. Hovered needs both isHover and the thumb as HoverPart.
    ''' </summary>
    Private Shared Function ResolveThumbState(ByVal s As ScrollbarController.State, ByVal isHover As Boolean) As DRAVOLIOInteractionState
        If s.Dragging OrElse s.DownPart = ScrollbarController.Part.Thumb Then Return DRAVOLIOInteractionState.Pressed
        If isHover AndAlso s.HoverPart = ScrollbarController.Part.Thumb Then Return DRAVOLIOInteractionState.Hovered
        Return DRAVOLIOInteractionState.None
    End Function

    ''' <summary>
    ''' A pressed part counts as Pressed regardless of isHover. Hovered needs isHover and a matching
    ''' HoverPart.
    ''' </summary>
    Private Shared Function PartState(ByVal part As ScrollbarController.Part,
                                      ByVal s As ScrollbarController.State,
                                      ByVal isHover As Boolean) As DRAVOLIOInteractionState
        If s.DownPart = part Then Return DRAVOLIOInteractionState.Pressed
        If Not isHover Then Return DRAVOLIOInteractionState.None
        If s.HoverPart = part Then Return DRAVOLIOInteractionState.Hovered
        Return DRAVOLIOInteractionState.None
    End Function

    ' Small triangular glyph that recolours with the button's state:
    '   normal    → base ink
    '   hovered   → mixed 18 % toward white
    '   pressed   → mixed 8 % toward black and shifted down slightly
    Private Shared Sub DrawArrowGlyph(ByVal canvas As SKCanvas, ByVal r As SKRect, ByVal isUp As Boolean,
                                      ByVal dpi As Single, ByVal st As DRAVOLIOInteractionState,
                                      ByVal baseInk As SKColor)
        If canvas Is Nothing OrElse r.IsEmpty Then Return

        ' Inset per side. A 10 px wide button at dpi 1 gives max(2.4, 2.6) = 2.6, leaving a 4.8 px
        ' box. A rect too small for the inset gets no glyph.
        Dim pad = Math.Max(2.4F * dpi, r.Width * 0.26F)
        Dim rr = r
        rr.Inflate(-pad, -pad)
        If rr.IsEmpty Then Return

        Dim cx = PixelSnap.SnapHalf(rr.MidX)
        Dim cy = PixelSnap.SnapHalf(rr.MidY)
        ' Half-width is 58 % of the inset box, so the triangle is 1.16 times its width and reaches
        ' into the padding: a 4.8 px box gives halfW 2.78.
        Dim halfW = rr.Width * 0.58F
        Dim halfH = rr.Height * 0.42F

        Dim ink = baseInk
        If st = DRAVOLIOInteractionState.Hovered Then
            ink = ColorMath.Mix(ink, SKColors.White, 0.18F).WithAlpha(CByte(235))
        ElseIf st = DRAVOLIOInteractionState.Pressed Then
            ink = ColorMath.Mix(ink, SKColors.Black, 0.08F).WithAlpha(CByte(245))
            ' Tiny Y displacement only; pressed state must not draw a fill or shadow.
            cy += Math.Max(0.6F * dpi, 0.8F)
        End If

        ' A dark, faint outline. It is stroked before the fill, so the fill covers the inner half
        ' of the stroke and only the outer half shows.
        Dim shadow = ColorMath.Mix(ink, SKColors.Black, 0.35F).WithAlpha(CByte(50))
        ' Never below 1 px.
        Dim lineW = Math.Max(1.0F, 1.25F * dpi)

        Using path As New SKPath()
            If isUp Then
                ' Up arrow: apex at the top, base at the bottom.
                path.MoveTo(cx, cy - halfH)
                path.LineTo(cx - halfW, cy + halfH)
                path.LineTo(cx + halfW, cy + halfH)
            Else
                ' Down arrow: apex at the bottom, base at the top.
                path.MoveTo(cx, cy + halfH)
                path.LineTo(cx - halfW, cy - halfH)
                path.LineTo(cx + halfW, cy - halfH)
            End If
            ' Closing the triangle makes the stroke join the last corner with a round join instead
            ' of leaving two round ends.
            path.Close()

            Using shadowPaint As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = lineW, .StrokeJoin = SKStrokeJoin.Round, .StrokeCap = SKStrokeCap.Round, .Color = shadow}
                canvas.DrawPath(path, shadowPaint)
            End Using
            Using inkPaint As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Fill,
                                                   .Color = ink}
                canvas.DrawPath(path, inkPaint)
            End Using
        End Using
    End Sub

    ' Feathered rim bands — four thin gradient strips (one per edge) clipped
    ' to the supplied channel path, fading from the edge colour to fully
    ' transparent toward the inside. Drawn on top of the channel before the
    ' thumb.
    '
    ' Geometry (same for every edge):
    '   • edgeInset = max(0.75 * dpi, 5 % of thickness)
    '   • bandLen   = max(1.5 * dpi, 12 % of thickness)
    Private Shared Sub DrawFeatheredRim(ByVal canvas As SKCanvas, ByVal channel As SKRect,
                                        ByVal chPath As SKPath, ByVal dpi As Single,
                                        ByVal thickness As Single, ByVal edge As SKColor, ByVal zero As SKColor)
        ' At thickness 10 and dpi 1, bandLen is max(1.5, 1.2) = 1.5 px and edgeInset is max(0.75,
        ' 0.5) = 0.75 px.
        Dim bandLen = Math.Max(1.5F * dpi, thickness * 0.12F)
        Dim edgeInset = Math.Max(0.75F * dpi, thickness * 0.05F)

        ' Clipped to the channel path so the bands stop at the rounded ends. The clip is restored
        ' at the end of this method.
        Dim save = canvas.Save()
        canvas.ClipPath(chPath, SKClipOperation.Intersect, True)

        ' LEFT — edge band fading right (inward).
        Dim rL = New SKRect(channel.Left + edgeInset,
                            channel.Top + edgeInset,
                            channel.Left + edgeInset + bandLen,
                            channel.Bottom - edgeInset)
        ' The left and right bands span the full inset height and overlap the top and bottom
        ' bands, so the fades stack in the corners.
        Using p As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
            Using sh = SKShader.CreateLinearGradient(
                           New SKPoint(rL.Left, rL.Top),
                           New SKPoint(rL.Right, rL.Top),
                           New SKColor() {edge, zero},
                           New Single() {0F, 1F}, SKShaderTileMode.Clamp)
                p.Shader = sh
                canvas.DrawRect(rL, p)
            End Using
        End Using
        ' RIGHT — edge band fading left (inward).
        Dim rR = New SKRect(channel.Right - edgeInset - bandLen,
                            channel.Top + edgeInset,
                            channel.Right - edgeInset,
                            channel.Bottom - edgeInset)
        ' The gradient runs from zero to edge, left to right, so the opaque end is at the outer
        ' edge, mirroring the left band.
        Using p As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
            Using sh = SKShader.CreateLinearGradient(
                           New SKPoint(rR.Left, rR.Top),
                           New SKPoint(rR.Right, rR.Top),
                           New SKColor() {zero, edge},
                           New Single() {0F, 1F}, SKShaderTileMode.Clamp)
                p.Shader = sh
                canvas.DrawRect(rR, p)
            End Using
        End Using
        ' TOP — edge band fading down (inward).
        Dim rT = New SKRect(channel.Left + edgeInset,
                            channel.Top + edgeInset,
                            channel.Right - edgeInset,
                            channel.Top + edgeInset + bandLen)
        Using p As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
            Using sh = SKShader.CreateLinearGradient(
                           New SKPoint(rT.Left, rT.Top),
                           New SKPoint(rT.Left, rT.Bottom),
                           New SKColor() {edge, zero},
                           New Single() {0F, 1F}, SKShaderTileMode.Clamp)
                p.Shader = sh
                canvas.DrawRect(rT, p)
            End Using
        End Using
        ' BOTTOM — edge band fading up (inward).
        Dim rB = New SKRect(channel.Left + edgeInset,
                            channel.Bottom - edgeInset - bandLen,
                            channel.Right - edgeInset,
                            channel.Bottom - edgeInset)
        Using p As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
            Using sh = SKShader.CreateLinearGradient(
                           New SKPoint(rB.Left, rB.Top),
                           New SKPoint(rB.Left, rB.Bottom),
                           New SKColor() {zero, edge},
                           New Single() {0F, 1F}, SKShaderTileMode.Clamp)
                p.Shader = sh
                canvas.DrawRect(rB, p)
            End Using
        End Using

        canvas.RestoreToCount(save)
    End Sub

    ' Arc cap for an arrow button. The outer side is a straight edge; the
    ' inner side bows toward the cap with a quadratic curve whose depth is
    ' limited by the cap height and the channel thickness.
    Private Shared Sub DrawArcCapConcave(ByVal canvas As SKCanvas, ByVal capRect As SKRect, ByVal isTop As Boolean,
                                         ByVal dpi As Single, ByVal thickness As Single,
                                         ByVal topA As SKColor, ByVal botB As SKColor)
        If capRect.IsEmpty Then Return
        ' Control-point offset is min(58 % of cap height, half thickness), then at least 2 × dpi,
        ' so the floor can exceed the first limit on small caps. A cap height of 12.6 with
        ' thickness 10 gives 5.
        Dim arcH = Math.Min(capRect.Height * 0.58F, thickness * 0.5F)
        arcH = Math.Max(arcH, 2.0F * dpi)
        Dim cx = (capRect.Left + capRect.Right) * 0.5F
        Using p As New SKPath()
            If isTop Then
                ' Top cap: straight outer edge, inner (bottom) edge bowed upward.
                p.MoveTo(capRect.Left, capRect.Top)
                p.LineTo(capRect.Right, capRect.Top)
                p.LineTo(capRect.Right, capRect.Bottom)
                ' A quadratic curve reaches half its control offset at its midpoint, so with arcH
                ' 5 the inner edge bows 2.5 px into the cap.
                p.QuadTo(cx, capRect.Bottom - arcH, capRect.Left, capRect.Bottom)
            Else
                ' Bottom cap: straight outer edge, inner (top) edge bowed downward.
                p.MoveTo(capRect.Left, capRect.Bottom)
                p.LineTo(capRect.Right, capRect.Bottom)
                p.LineTo(capRect.Right, capRect.Top)
                p.QuadTo(cx, capRect.Top + arcH, capRect.Left, capRect.Top)
            End If
            p.Close()
            Using capPaint As New SKPaint With {
                   .IsAntialias = True, .Style = SKPaintStyle.Fill}
                ' The gradient spans the widened cap rect, including the part that overlaps the
                ' track.
                Using capShader = SKShader.CreateLinearGradient(
                                      New SKPoint(capRect.Left, capRect.Top),
                                      New SKPoint(capRect.Left, capRect.Bottom),
                                      New SKColor() {topA, botB},
                                      New Single() {0F, 1F}, SKShaderTileMode.Clamp)
                    capPaint.Shader = capShader
                    canvas.DrawPath(p, capPaint)
                End Using
            End Using
        End Using
    End Sub

    ' --- Channel path builder ---
    ' Rounded rectangle with an optional pinch on both long sides at yJoinTop
    ' and yJoinBot. The join positions are clamped inside the rounded corners;
    ' pinchDepth sets how far each pinch reaches inward and pinchSpan how far
    ' it extends along the edge.
    Private Shared Function BuildChannelPathWithConcaveJoins(ByVal channel As SKRect, ByVal radius As Single, ByVal yJoinTop As Single, ByVal yJoinBot As Single, ByVal pinchDepth As Single, ByVal pinchSpan As Single) As SKPath
        Dim left = channel.Left
        Dim right = channel.Right
        Dim top = channel.Top
        Dim bottom = channel.Bottom
        Dim r = Math.Max(1.0F, radius) ' corner radius, at least one pixel
        ' Join positions are kept between the corners. If the rect is shorter than 2 × r, Max wins
        ' and both land on top + r.
        yJoinTop = Math.Max(top + r, Math.Min(bottom - r, yJoinTop))
        yJoinBot = Math.Max(top + r, Math.Min(bottom - r, yJoinBot))
        ' Each pinch runs this far above and below its join, 2 × pinchSpan in total.
        Dim pinchHalf = pinchSpan ' length of the pinch along the edge
        Dim pinchIn = pinchDepth ' inward depth of the pinch
        Dim path As New SKPath()

        ' Start on the top edge after the top-left corner.
        path.MoveTo(left + r, top)

        ' Top edge
        path.LineTo(right - r, top)
        ' Corners are quadratic curves with the control point on the corner, not circular arcs.
        path.QuadTo(right, top, right, top + r)
        ' Right edge down to the first pinch zone
        path.LineTo(right, yJoinTop - pinchHalf)
        ' Right pinch at top (two quads forming the concave join)
        path.QuadTo(right, yJoinTop, right - pinchIn, yJoinTop)
        path.QuadTo(right, yJoinTop, right, yJoinTop + pinchHalf)
        ' Right edge down to second pinch zone
        path.LineTo(right, yJoinBot - pinchHalf)
        ' Right pinch at bottom
        path.QuadTo(right, yJoinBot, right - pinchIn, yJoinBot)
        path.QuadTo(right, yJoinBot, right, yJoinBot + pinchHalf)
        ' Right edge down to the bottom-right corner
        path.LineTo(right, bottom - r)
        path.QuadTo(right, bottom, right - r, bottom)
        ' Bottom edge
        path.LineTo(left + r, bottom)
        path.QuadTo(left, bottom, left, bottom - r)
        ' Left edge up to second pinch zone
        path.LineTo(left, yJoinBot + pinchHalf)
        ' Left pinch at bottom
        path.QuadTo(left, yJoinBot, left + pinchIn, yJoinBot)
        path.QuadTo(left, yJoinBot, left, yJoinBot - pinchHalf)
        ' Left edge up to first pinch zone
        path.LineTo(left, yJoinTop + pinchHalf)
        ' Left pinch at top
        path.QuadTo(left, yJoinTop, left + pinchIn, yJoinTop)
        path.QuadTo(left, yJoinTop, left, yJoinTop - pinchHalf)
        path.LineTo(left, top + r)
        path.QuadTo(left, top, left + r, top)
        path.Close()

        Return path
    End Function

    ' --- Small helpers --------------------------------------------------------------

    Private Shared Function Union3(ByVal a As SKRect,
                                   ByVal b As SKRect,
                                   ByVal c As SKRect) As SKRect
        ' Compute the bounding box of up + channel + down.
        Dim left = Math.Min(a.Left, Math.Min(b.Left, c.Left))
        Dim top = Math.Min(a.Top, Math.Min(b.Top, c.Top))
        Dim right = Math.Max(a.Right, Math.Max(b.Right, c.Right))
        Dim bottom = Math.Max(a.Bottom, Math.Max(b.Bottom, c.Bottom))

        ' Guard against zero-sized rects from degenerate track metrics.
        If right <= left OrElse bottom <= top Then Return SKRect.Empty

        Return PixelSnap.SnapRectHalf(New SKRect(left, top, right, bottom))
    End Function

    ''' <summary>
    ''' ByRef, so the recoloured overlay reaches the caller. A colour is replaced only when the
    ''' overlay and the theme state both enable it. A null theme leaves the overlay unchanged.
    ''' </summary>
    Private Shared Sub ApplyThumbInteractionColors(ByRef overlay As DRAVOLIOVisualInteractionOverlaySpec,
                                                   ByVal interactionTheme As IMASInteractionTheme,
                                                   ByVal state As DRAVOLIOInteractionState)
        If interactionTheme Is Nothing Then Exit Sub

        ' The foundation Interaction family supplies the thumb's hover/pressed fill and ring colours;
        ' the overlay keeps its own alpha.
        Dim stateTheme = ResolveScrollDRAVOLIOInteractionThemeState(interactionTheme, state)
        If overlay.FillEnabled AndAlso stateTheme.Fill.Enabled Then overlay.Fill = stateTheme.Fill.Color.WithAlpha(overlay.Fill.Alpha)
        If overlay.RingEnabled AndAlso stateTheme.Ring.Enabled Then overlay.Ring = stateTheme.Ring.Color.WithAlpha(overlay.Ring.Alpha)
    End Sub

    Private Shared Function ResolveScrollDRAVOLIOInteractionThemeState(ByVal interactionTheme As IMASInteractionTheme,
                                                                  ByVal state As DRAVOLIOInteractionState) As DRAVOLIOInteractionThemeState
        ' None, and any state not listed below, maps to DRAVOLIOInteractionThemeState.None.
        If interactionTheme Is Nothing Then Return DRAVOLIOInteractionThemeState.None

        Select Case state
            Case DRAVOLIOInteractionState.Hovered
                Return interactionTheme.Hover
            Case DRAVOLIOInteractionState.Pressed
                Return interactionTheme.Pressed
            Case DRAVOLIOInteractionState.Selected
                Return interactionTheme.Selected
            Case DRAVOLIOInteractionState.Focused
                Return interactionTheme.Focused
            Case Else
                Return DRAVOLIOInteractionThemeState.None
        End Select
    End Function

    ''' <summary>
    ''' Only sets the flag. Every Skia object is created and released inside Paint, so there is
    ''' nothing else to free here, and calling this twice is harmless.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _disposed = True
    End Sub
End Class
End Namespace
