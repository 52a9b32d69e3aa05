' Measures and paints a rounded status notice card. The card has a tone-colored accent strip, an
' optional round icon badge sitting on the seam between that strip and a lighter content plate,
' and a title above a wrapped message. Property setters normalize input through
' DRAVOLIOStatusBannerVisualPolicy, restart a short reveal motion and request layout or repaint.
' The motion runner feeds eased progress back into fields that Render reads to slide the card and
' fade its tone color. Render snaps the bounds and builds a chrome layout that mirrors for
' right-to-left text. It then paints card surface, wash, accent, plate, frame and content in that
' order, so each layer sits on the one before it.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Rendering
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports Privarex.UI.General
Imports Privarex.UI.Values
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Icons
Imports SkiaSharp

Imports Privarex.UI.Layout

Namespace Controls

    ''' <summary>
    ''' Compact first-class informational/status notice surface.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOStatusBanner
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Per-paint chrome geometry produced by ResolveChromeLayout. HasContentPlate and HasBadge
        ''' stay False when the icon is hidden or the plate would be 2 px or narrower, and the
        ''' drawing methods skip those parts accordingly.
        ''' </summary>
        Private Structure StatusBannerChromeLayout
            Friend AccentRect As SKRect
            Friend ContentPlateRect As SKRect
            Friend IconBadgeRect As SKRect
            Friend TextRect As SKRect
            Friend HasContentPlate As Boolean
            Friend HasBadge As Boolean
            Friend IsRtl As Boolean
        End Structure

        ''' <summary>
        ''' Ring-snapped card rectangle and corner radius shared by every layer after the base card
        ''' surface. HasValue is False for bounds of 1 px or less, or for a non-positive radius, and
        ''' each layer then draws nothing.
        ''' </summary>
        Private Structure StatusBannerSurfaceGeometry
            Friend Bounds As SKRect
            Friend Radius As Single
            Friend Dpi As Single
            Friend HasValue As Boolean
        End Structure

        ''' <summary>
        ''' Resolved once for the type by the shared initializer. It is shared by all instances for
        ''' the card surface drawing and the surface radius.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOStatusBanner))

        ''' <summary>
        ''' Painters owned by this instance and released in Dispose.
        ''' </summary>
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        Private ReadOnly _frameBorder As New DRAVOLIOSurfaceFrameBorderPainter()
        Private _title As String = String.Empty
        Private _message As String = String.Empty
        Private _tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info
        Private _showIcon As Boolean = True
        ''' <summary>
        ''' Kept apart from the base class's own disposal state so Dispose runs its cleanup once and
        ''' no reveal motion can start afterward.
        ''' </summary>
        Private _disposedLocal As Boolean
        Private _revealMotionRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' Defaults to 1 so a banner that has never animated draws fully in place. _hasRevealMotion
        ''' gates whether the progress is applied at all.
        ''' </summary>
        Private _revealProgress As Single = 1.0F
        Private _hasRevealMotion As Boolean

        Public Sub New()
            MyBase.New()
        End Sub


        ''' <summary>
        ''' The initializer writes the fields directly instead of going through the setters, so a
        ''' new banner starts without reveal motion, TextChanged or a layout refresh request.
        ''' </summary>
        Public Shared Function Create(
            Optional title As String = Nothing,
            Optional message As String = Nothing,
            Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info) As DRAVOLIOStatusBanner

            Return New DRAVOLIOStatusBanner() With {
                ._title = DRAVOLIOStatusBannerVisualPolicy.NormalizeTitle(title),
                ._message = DRAVOLIOStatusBannerVisualPolicy.NormalizeMessage(message),
                ._tone = DRAVOLIOStatusBannerVisualPolicy.NormalizeTone(tone)
            }
        End Function

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Normalization happens before the ordinal comparison, so two inputs that
                ' normalize to the same title count as no change and trigger nothing.
                Dim resolved = DRAVOLIOStatusBannerVisualPolicy.NormalizeTitle(value)
                If String.Equals(_title, resolved, StringComparison.Ordinal) Then Return
                _title = resolved
                ' The reveal restarts before layout is requested, so the next paint already uses
                ' progress 0, with the card shifted down and its tone faded.
                StartStatusBannerRevealMotion()
                RaiseTextChanged()
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOStatusBanner.Title")
                InvalidateVisual()
            End Set
        End Property

        Public Property Message As String
            Get
                Return _message
            End Get
            Set(value As String)
                Dim resolved = DRAVOLIOStatusBannerVisualPolicy.NormalizeMessage(value)
                If String.Equals(_message, resolved, StringComparison.Ordinal) Then Return
                _message = resolved
                StartStatusBannerRevealMotion()
                RaiseTextChanged()
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOStatusBanner.Message")
                InvalidateVisual()
            End Set
        End Property

        Public Property Tone As DRAVOLIOToastTone
            Get
                Return _tone
            End Get
            Set(value As DRAVOLIOToastTone)
                ' Tone affects color, icon kind and the resolved title text. This setter only
                ' restarts the reveal and repaints.
                Dim resolved = DRAVOLIOStatusBannerVisualPolicy.NormalizeTone(value)
                If _tone = resolved Then Return
                _tone = resolved
                StartStatusBannerRevealMotion()
                InvalidateVisual()
            End Set
        End Property

        Public Property ShowIcon As Boolean
            Get
                Return _showIcon
            End Get
            Set(value As Boolean)
                ' The icon reserve changes measured width (92 versus 30 units), which is why a
                ' layout refresh is requested here.
                If _showIcon = value Then Return
                _showIcon = value
                StartStatusBannerRevealMotion()
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOStatusBanner.ShowIcon")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Each fluent method routes through its property setter, so chained calls get the same
        ''' normalization, reveal motion and invalidation as direct assignment.
        ''' </summary>
        Public Function WithTitle(value As String) As DRAVOLIOStatusBanner
            Title = value
            Return Me
        End Function

        Public Function WithMessage(value As String) As DRAVOLIOStatusBanner
            Message = value
            Return Me
        End Function

        Public Function WithTone(value As DRAVOLIOToastTone) As DRAVOLIOStatusBanner
            Tone = value
            Return Me
        End Function

        Public Function WithIcon(value As Boolean) As DRAVOLIOStatusBanner
            ShowIcon = value
            Return Me
        End Function

        ''' <summary>
        ''' Shadows hides the base method so chained calls keep returning DRAVOLIOStatusBanner.
        ''' </summary>
        Public Shadows Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOStatusBanner
            SetSize(sizeIntent)
            Return Me
        End Function


        ''' <summary>
        ''' Start guard: after disposal the banner must not create a new runner that would call back
        ''' into a dead control.
        ''' </summary>
        Private Sub StartStatusBannerRevealMotion()
            If _disposedLocal Then Return
            ' Passing False disposes any running timeline without snapping progress to 1, so a
            ' rapid second change restarts from 0 instead of flashing the settled state first.
            StopStatusBannerRevealMotion(False)
            _revealProgress = 0.0F
            _hasRevealMotion = True
            Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.PanelReveal, 0.0F, 1.0F)
            ' The runner receives three callbacks: repaint, per-frame progress update and
            ' completion. Only the completion path clears the reveal state.
            _revealMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me, "DRAVOLIOStatusBanner.PanelReveal", plan, AddressOf InvalidateVisual, AddressOf ApplyStatusBannerRevealMotionFrame, AddressOf CompleteStatusBannerRevealMotionFrame)
            _revealMotionRunner.Start()
            InvalidateVisual()
        End Sub

        Private Sub ApplyStatusBannerRevealMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            ' Eased progress is clamped before storage, so easing overshoot cannot push the offset
            ' or alpha scale outside their intended ranges.
            _revealProgress = DRAVOLIOMotionSystem.ClampProgress(frame.EasedProgress)
            _hasRevealMotion = True
            InvalidateVisual()
        End Sub

        Private Sub CompleteStatusBannerRevealMotionFrame(frame As DRAVOLIOMotionFrame)
            ' Passing True restores progress to 1 and clears _hasRevealMotion, so bounds and
            ' colors go back to their untouched values.
            StopStatusBannerRevealMotion(True)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Shared by restart, completion and Dispose. Only completion and Dispose reset the reveal
        ''' values.
        ''' </summary>
        Private Sub StopStatusBannerRevealMotion(resetReveal As Boolean)
            If _revealMotionRunner IsNot Nothing Then
                _revealMotionRunner.Dispose()
                _revealMotionRunner = Nothing
            End If

            If resetReveal Then
                _revealProgress = 1.0F
                _hasRevealMotion = False
            End If
        End Sub

        Private Function ResolveStatusBannerRevealBounds(bounds As SKRect, dpi As Single) As SKRect
            If Not _hasRevealMotion Then Return bounds
            ' Bounds of 1 px or less are returned unchanged, matching the early exits in Render.
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return bounds

            Dim progress As Single = DRAVOLIOMotionSystem.ClampProgress(_revealProgress)
            Dim scale As Single = Math.Max(0.1F, dpi)
            ' Offset shrinks from 4 units times the scale at progress 0 to zero at progress 1. For
            ' example, progress 0.5 at scale 2 gives (1 − 0.5) × 4 × 2 = 4 px. Scale is floored at
            ' 0.1 so a zero dpi still yields a finite value.
            Dim offset As Single = (1.0F - progress) * 4.0F * scale
            ' The whole rectangle moves down by the offset, keeping its size, so the card appears
            ' to settle upward into place.
            Return New SKRect(
                bounds.Left,
                bounds.Top + offset,
                bounds.Right,
                bounds.Bottom + offset)
        End Function

        Private Function ApplyStatusBannerRevealAlpha(color As SKColor) As SKColor
            If Not _hasRevealMotion Then Return color

            Dim progress As Single = DRAVOLIOMotionSystem.ClampProgress(_revealProgress)
            ' Alpha never drops below 45 percent during the reveal, so the tone stays visible from
            ' the first frame. For example, alpha 255 at progress 0.2 becomes CInt(255 × 0.45) =
            ' 114.
            Dim alphaScale As Single = Math.Max(0.45F, progress)
            Dim alpha As Byte = CByte(Math.Max(0, Math.Min(255, CInt(CDbl(color.Alpha) * alphaScale))))
            Return color.WithAlpha(alpha)
        End Function


        ''' <summary>
        ''' Both layout entry points run the full intrinsic measurement and pick one part of the
        ''' result. A Nothing context falls back to the default size context.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            ' The normalized context is used for text measurement and also passed on to the size
            ' resolver, so both parts see the same context.
            Dim normalizedContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim titleSize = MeasureText(normalizedContext, ResolveTitleText(), DRAVOLIOTextStyle.Small)
            Dim messageSize = MeasureText(normalizedContext, ResolveMessageText(), DRAVOLIOTextStyle.Body)
            Dim contentReserve = ResolveLeadingContentReserve()

            ' Width is driven by the wider of title and message plus the leading reserve and a
            ' 20-unit trailing pad, never under 320. For example, with the icon shown (reserve 92)
            ' and a 200-wide message: 92 + 200 + 20 = 312, which rises to 320.
            Dim textWidth = Math.Max(titleSize.Width, messageSize.Width)
            Dim minWidth = Math.Max(320.0F, contentReserve + textWidth + 20.0F)
            ' Message height is floored at 21 to match the minimum message line height used when
            ' drawing. With a 16-high title and 19-high message: 16 + 4 + 21 = 41, then 14 + 41 +
            ' 14 = 69, which rises to the 86 floor.
            Dim textHeight = titleSize.Height + 4.0F + Math.Max(messageSize.Height, 21.0F)
            Dim minHeight = Math.Max(86.0F, 14.0F + textHeight + 14.0F)
            Dim min = New SKSize(320.0F, 86.0F)

            ' Padding mirrors the text inset used by ResolveTextRect: the leading reserve, 14
            ' above and below, and 20 on the trailing side.
            Dim padding = New DRAVOLIOLayoutInset(ResolveLeadingContentReserve(), 14.0F, 20.0F, 14.0F)

            ' Width may grow without limit while height stays at the measured value. Extra space
            ' therefore widens the text area rather than adding vertical room.
            Return DRAVOLIOSizeResolver.FromMeasured(
                New SKSize(minWidth, minHeight),
                min,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                normalizedContext,
                canGrowWidth:=True,
                canGrowHeight:=False,
                padding:=padding)
        End Function

        Private Function MeasureText(context As DRAVOLIOSizeContext, text As String, style As DRAVOLIOTextStyle) As SKSize
            ' Empty text is measured as a single space so an empty title or message still reserves
            ' one line of height. Width is unbounded, so the result is the single-line extent.
            Return DRAVOLIOLayoutTextMeasureGateway.Measure(context?.IntegrationContext, If(String.IsNullOrEmpty(text), " ", text), style, Single.PositiveInfinity, False).Size
        End Function

        Private Function ResolveLeadingContentReserve() As Single
            ' 30 matches the no-icon text inset of 10 + 20 in ResolveTextRect. With the icon
            ' shown, the reserve is 52 + 25 + 15 = 92.
            If Not _showIcon Then Return 30.0F
            Return 52.0F + 25.0F + 15.0F
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)

            ' Nothing is drawn without a canvas and theme, or for degenerate bounds.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            ' Snapping can shrink the rectangle, so the size check is repeated on the snapped
            ' result.
            Dim snapped = PixelSnap.SnapRect(pixelBounds, dpi)
            If snapped.Width <= 1.0F OrElse snapped.Height <= 1.0F Then Return
            Dim revealBounds = ResolveStatusBannerRevealBounds(snapped, dpi)

            ' The layout plan supplies the metric dpi used for the chrome geometry and the icon
            ' decision used for the layout. The base card surface below uses the snapped dpi
            ' instead.
            Dim metrics = DRAVOLIOStatusBannerLayoutPlan.Create(ctx, revealBounds, SizeIntent, _showIcon)
            Dim visualDpi = metrics.MetricDpi

            ' The base card is drawn before the surface geometry check, so it still appears when
            ' the ring-snapped rounded surface cannot be built.
            _primitives.DrawCardSurface(canvas, ctx, revealBounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

            Dim surface = ResolveStatusBannerSurfaceGeometry(revealBounds, visualDpi)
            If Not surface.HasValue Then Return

            Dim toneColor = DRAVOLIOStatusBannerVisualPolicy.ResolveToneColor(ctx, _tone)
            toneColor = ApplyStatusBannerRevealAlpha(toneColor)
            ' A disabled banner uses a fixed alpha of 98, overriding any reveal fade computed just
            ' above.
            If Not Enabled Then toneColor = toneColor.WithAlpha(98)

            Dim titleText = ResolveTitleText()
            Dim messageText = ResolveMessageText()
            ' Direction is inferred from the displayed strings themselves. The accent, plate,
            ' badge, gradients and text alignment all mirror from this one flag.
            Dim isRtl As Boolean = DRAVOLIOStatusBannerVisualPolicy.ResolveTextIsRtl(titleText, messageText)
            Dim layout = ResolveChromeLayout(surface.Bounds, metrics.ShowIcon, isRtl, surface.Dpi)

            ' Painting order matters: the wash tints the whole card, then the accent and plate
            ' cover parts of it, the frame strokes over both, and icon and text come last so
            ' nothing overlaps them.
            DrawSemanticWash(canvas, surface, toneColor)
            DrawIntegratedAccentPanel(canvas, surface, layout.AccentRect, toneColor, isRtl)
            DrawContentPlate(canvas, ctx, surface, layout, toneColor)
            DrawStatusBannerFrame(canvas, ctx, surface)
            DrawContent(canvas, ctx, layout, toneColor, titleText, messageText, isRtl, surface.Dpi)
        End Sub

        Private Shared Function ResolveChromeLayout(bounds As SKRect, showIcon As Boolean, isRtl As Boolean, dpi As Single) As StatusBannerChromeLayout
            Dim layout As New StatusBannerChromeLayout() With {.IsRtl = isRtl}
            Dim scale As Single = PixelSnap.SafeDpi(dpi)
            ' Accent width comes from the policy in scaled units and is capped at the card width,
            ' so the strip never extends past the card.
            Dim accentWidth = Math.Min(DRAVOLIOStatusBannerVisualPolicy.ResolveAccentSegmentWidth(showIcon) * scale, Math.Max(0.0F, bounds.Width))
            Dim inset As Single = 2.0F * scale
            If isRtl Then
                layout.AccentRect = New SKRect(Math.Max(bounds.Left, bounds.Right - accentWidth), bounds.Top, bounds.Right, bounds.Bottom)
            Else
                layout.AccentRect = New SKRect(bounds.Left, bounds.Top, Math.Min(bounds.Right, bounds.Left + accentWidth), bounds.Bottom)
            End If

            If showIcon Then
                ' The plate overlaps the accent by a tail of at most 22 units, and by no more than
                ' half the accent, which gives the badge a seam to sit on. As a worked case,
                ' assume a 400 × 86 card at scale 1 with a 60-wide accent. The tail is 22, the
                ' minimum content width is max(80, 144) = 144, and the plate left edge is min(256,
                ' 38) = 38, giving a plate from 38 to 398.
                Dim tailWidth As Single = Math.Min(22.0F * scale, Math.Max(0.0F, accentWidth * 0.5F))
                Dim minContentWidth = Math.Min(bounds.Width, Math.Max(80.0F * scale, bounds.Width * 0.36F))
                If isRtl Then
                    Dim contentRight = Math.Max(bounds.Left + minContentWidth, bounds.Right - accentWidth + tailWidth)
                    contentRight = Math.Min(bounds.Right - inset, contentRight)
                    layout.ContentPlateRect = New SKRect(bounds.Left + inset, bounds.Top + inset, contentRight, bounds.Bottom - inset)
                Else
                    ' The Min keeps at least the minimum content width on narrow cards by moving
                    ' the seam toward the accent. The following Max keeps the plate 2 units inside
                    ' the card edge.
                    Dim contentLeft = Math.Min(bounds.Right - minContentWidth, bounds.Left + accentWidth - tailWidth)
                    contentLeft = Math.Max(bounds.Left + inset, contentLeft)
                    layout.ContentPlateRect = New SKRect(contentLeft, bounds.Top + inset, bounds.Right - inset, bounds.Bottom - inset)
                End If
                ' A plate of 2 px or less in either direction disables both the plate and the
                ' badge, so a squeezed banner falls back to accent and text only.
                layout.HasContentPlate = layout.ContentPlateRect.Width > 2.0F AndAlso layout.ContentPlateRect.Height > 2.0F
                layout.HasBadge = layout.HasContentPlate
                If layout.HasBadge Then
                    ' The badge is at most 50 and at least 18 units, and otherwise card height
                    ' minus 16. It is centered on the plate's seam edge and vertically on the
                    ' card. In the 86-high example it is 50 wide, spanning x 13 to 63 around the
                    ' seam at 38.
                    Dim badgeSize = Math.Min(50.0F * scale, Math.Max(18.0F * scale, bounds.Height - 16.0F * scale))
                    Dim badgeEdge = If(isRtl, layout.ContentPlateRect.Right, layout.ContentPlateRect.Left)
                    Dim badgeCenterY = bounds.MidY
                    layout.IconBadgeRect = New SKRect(badgeEdge - badgeSize / 2.0F, badgeCenterY - badgeSize / 2.0F, badgeEdge + badgeSize / 2.0F, badgeCenterY + badgeSize / 2.0F)
                End If
                layout.TextRect = ResolveTextRect(bounds, layout.ContentPlateRect, layout.IconBadgeRect, showIcon, isRtl, scale)
            Else
                ' Without the icon there is no plate. The full bounds stand in as the content
                ' rectangle, and the badge rectangle is empty.
                layout.ContentPlateRect = bounds
                layout.HasContentPlate = False
                layout.HasBadge = False
                layout.IconBadgeRect = SKRect.Empty
                layout.TextRect = ResolveTextRect(bounds, bounds, layout.IconBadgeRect, showIcon, isRtl, scale)
            End If
            Return layout
        End Function

        ''' <summary>
        ''' Insets are 14 units top and bottom and 20 at each plate edge. With the icon shown, the
        ''' text also clears the badge by 15 units on the seam side. In the 400-wide example the
        ''' text starts at max(58, 63 + 15) = 78 and ends at 378.
        ''' </summary>
        Private Shared Function ResolveTextRect(bounds As SKRect, contentPlateRect As SKRect, iconBadgeRect As SKRect, showIcon As Boolean, isRtl As Boolean, dpi As Single) As SKRect
            Dim top As Single = bounds.Top + 14.0F * dpi
            Dim bottom As Single = bounds.Bottom - 14.0F * dpi
            If showIcon Then
                Dim contentLeft As Single = contentPlateRect.Left + 20.0F * dpi
                Dim contentRight As Single = contentPlateRect.Right - 20.0F * dpi
                If isRtl Then
                    contentRight = Math.Min(contentRight, iconBadgeRect.Left - 15.0F * dpi)
                Else
                    contentLeft = Math.Max(contentLeft, iconBadgeRect.Right + 15.0F * dpi)
                End If

                Return New SKRect(contentLeft, top, contentRight, bottom)
            End If

            ' Without the icon, the accent side gets a 30-unit inset and the other side 20. This
            ' matches the 30-unit reserve used during measurement.
            Dim emphasisInset As Single = 10.0F * dpi + 20.0F * dpi
            If isRtl Then
                Return New SKRect(bounds.Left + 20.0F * dpi, top, bounds.Right - emphasisInset, bottom)
            End If

            Return New SKRect(bounds.Left + emphasisInset, top, bounds.Right - 20.0F * dpi, bottom)
        End Function

        Private Shared Function ResolveStatusBannerSurfaceGeometry(bounds As SKRect, dpi As Single) As StatusBannerSurfaceGeometry
            Dim geometry As New StatusBannerSurfaceGeometry() With {
                .Bounds = SKRect.Empty,
                .Radius = 0.0F,
                .Dpi = PixelSnap.SafeDpi(dpi),
                .HasValue = False
            }
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return geometry

            ' The surface is snapped to the ring base computed by the primitives painter, so the
            ' wash, accent, plate and frame share one pixel-aligned outline.
            Dim ring = DRAVOLIOVisualPrimitivesPainter.ComputeRingMetrics(geometry.Dpi)
            Dim ringBounds = DRAVOLIOVisualPrimitivesPainter.SnapRectToRingBase(bounds, ring)
            If ringBounds.Width <= 1.0F OrElse ringBounds.Height <= 1.0F Then Return geometry

            geometry.Bounds = ringBounds
            geometry.Radius = PixelSnap.SafeRadius(DRAVOLIOVisualPrimitivesPainter.ResolveSurfaceRadiusPx(_contract, ringBounds, geometry.Dpi))
            ' A radius of zero marks the geometry as unusable. Every later layer then skips
            ' drawing rather than painting square corners.
            geometry.HasValue = geometry.Radius > 0.0F
            Return geometry
        End Function

        Private Sub DrawSemanticWash(canvas As SKCanvas, surface As StatusBannerSurfaceGeometry, toneColor As SKColor)
            If canvas Is Nothing OrElse Not surface.HasValue OrElse surface.Bounds.Width <= 2.0F OrElse surface.Bounds.Height <= 2.0F Then Return

            ' Save and RestoreToCount in Finally undo the clip even if drawing throws. Without
            ' them the clip would leak into later layers.
            Dim save = canvas.Save()
            Try
                ' Clipping to the rounded card keeps the plain rectangle fill inside the corners.
                ' The path is released right after the clip is applied.
                Using clipPath = BuildOuterCardPath(surface.Bounds, surface.Radius)
                    canvas.ClipPath(clipPath, SKClipOperation.Intersect, antialias:=True)
                End Using
                Using washPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = WithToneAlpha(toneColor, 24, toneColor)
                }
                    canvas.DrawRect(surface.Bounds, washPaint)
                End Using
            Finally
                canvas.RestoreToCount(save)
            End Try
        End Sub

        Private Sub DrawIntegratedAccentPanel(canvas As SKCanvas, surface As StatusBannerSurfaceGeometry, accentRect As SKRect, toneColor As SKColor, isRtl As Boolean)
            If canvas Is Nothing OrElse Not surface.HasValue OrElse accentRect.Width <= 0.5F OrElse accentRect.Height <= 0.5F Then Return

            ' The panel is rebuilt from the ring-snapped surface instead of using the layout
            ' rectangle directly. This keeps it flush with the card edge after snapping, with its
            ' width capped by the surface.
            Dim accentWidth As Single = Math.Min(accentRect.Width, surface.Bounds.Width)
            Dim panelBounds As SKRect
            If isRtl Then
                panelBounds = New SKRect(Math.Max(surface.Bounds.Left, surface.Bounds.Right - accentWidth), surface.Bounds.Top, surface.Bounds.Right, surface.Bounds.Bottom)
            Else
                panelBounds = New SKRect(surface.Bounds.Left, surface.Bounds.Top, Math.Min(surface.Bounds.Right, surface.Bounds.Left + accentWidth), surface.Bounds.Bottom)
            End If
            panelBounds = PixelSnap.SnapRect(panelBounds, surface.Dpi)
            If panelBounds.Width <= 0.5F OrElse panelBounds.Height <= 0.5F Then Return

            Dim save = canvas.Save()
            Try
                Using clipPath = BuildOuterCardPath(surface.Bounds, surface.Radius)
                    canvas.ClipPath(clipPath, SKClipOperation.Intersect, antialias:=True)
                End Using
                ' The gradient always runs from the card's outer edge toward the content: it is
                ' left to right normally and right to left for RTL.
                Dim gradientStart = If(isRtl, New SKPoint(panelBounds.Right, panelBounds.MidY), New SKPoint(panelBounds.Left, panelBounds.MidY))
                Dim gradientEnd = If(isRtl, New SKPoint(panelBounds.Left, panelBounds.MidY), New SKPoint(panelBounds.Right, panelBounds.MidY))
                Using panelGradient = SKShader.CreateLinearGradient(
                    gradientStart,
                    gradientEnd,
                    New SKColor() {WithToneAlpha(ColorMath.Mix(toneColor, SKColors.White, 0.1F), 82, toneColor), WithToneAlpha(toneColor, 24, toneColor)},
                    Nothing,
                    SKShaderTileMode.Clamp)
                    Using panelPaint As New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = panelGradient
                    }
                        canvas.DrawRect(panelBounds, panelPaint)
                    End Using
                End Using
            Finally
                canvas.RestoreToCount(save)
            End Try
        End Sub

        Private Sub DrawContentPlate(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, surface As StatusBannerSurfaceGeometry, layout As StatusBannerChromeLayout, toneColor As SKColor)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse Not surface.HasValue OrElse Not layout.HasContentPlate OrElse layout.ContentPlateRect.Width <= 2.0F OrElse layout.ContentPlateRect.Height <= 2.0F Then Return
            ' The seam is the plate edge facing the accent. The material area runs from the seam
            ' to the card's far edge at full card height, ignoring the plate's 2-unit inset.
            Dim seam As Single = If(layout.IsRtl, layout.ContentPlateRect.Right, layout.ContentPlateRect.Left)
            seam = PixelSnap.Snap(seam, surface.Dpi)
            Dim materialRect As SKRect
            If layout.IsRtl Then
                materialRect = New SKRect(surface.Bounds.Left, surface.Bounds.Top, Math.Min(surface.Bounds.Right, Math.Max(surface.Bounds.Left, seam)), surface.Bounds.Bottom)
            Else
                materialRect = New SKRect(Math.Max(surface.Bounds.Left, Math.Min(surface.Bounds.Right, seam)), surface.Bounds.Top, surface.Bounds.Right, surface.Bounds.Bottom)
            End If
            materialRect = PixelSnap.SnapRect(materialRect, surface.Dpi)
            If materialRect.Width <= 2.0F OrElse materialRect.Height <= 2.0F Then Return

            ' Theme surface colors are used when present, otherwise white and a light fallback.
            ' Both are lightened toward white and set to alpha 150, so the tone wash still shows
            ' faintly through the plate.
            Dim veilTop As SKColor = If(ctx.SurfaceTheme?.SurfaceTop, SKColors.White)
            Dim veilBottom As SKColor = If(ctx.SurfaceTheme?.SurfaceBot, New SKColor(245, 248, 250, 255))
            veilTop = ColorMath.Mix(veilTop, SKColors.White, 0.28F).WithAlpha(150)
            veilBottom = ColorMath.Mix(veilBottom, SKColors.White, 0.12F).WithAlpha(150)

            Dim save = canvas.Save()
            Try
                Using clipPath = BuildOuterCardPath(surface.Bounds, surface.Radius)
                    canvas.ClipPath(clipPath, SKClipOperation.Intersect, antialias:=True)
                End Using
                ' Only the seam-side corners of the material shape are rounded. Its outer corners
                ' follow the card outline through the clip.
                Using materialPath = BuildContentMaterialPath(materialRect, surface.Radius, layout.IsRtl)
                    Using veilGradient = SKShader.CreateLinearGradient(
                            New SKPoint(materialRect.Left, materialRect.Top),
                            New SKPoint(materialRect.Left, materialRect.Bottom),
                            New SKColor() {veilTop, veilBottom},
                            Nothing,
                            SKShaderTileMode.Clamp)
                        Using veilPaint As New SKPaint() With {
                            .IsAntialias = True,
                            .Style = SKPaintStyle.Fill,
                            .Shader = veilGradient
                        }
                            canvas.DrawPath(materialPath, veilPaint)
                        End Using
                    End Using
                End Using
            Finally
                canvas.RestoreToCount(save)
            End Try
        End Sub

        Private Sub DrawStatusBannerFrame(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, surface As StatusBannerSurfaceGeometry)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse Not surface.HasValue Then Return
            ' The border spec comes from the secondary-card resolver at strength level 6 and is
            ' then scaled for the current dpi.
            Dim frameSpec = DRAVOLIOCardSecondaryFrameBorderResolver.Resolve(ctx, DRAVOLIOSurfaceFrameStrength.Level6)
            frameSpec = ScaleStatusBannerBorderSpec(frameSpec, surface.Dpi)
            _frameBorder.Draw(canvas, surface.Bounds, surface.Radius, surface.Dpi, frameSpec)
        End Sub

        Private Shared Function ScaleStatusBannerBorderSpec(spec As DRAVOLIOSurfaceFrameBorderSpec, dpi As Single) As DRAVOLIOSurfaceFrameBorderSpec
            Dim scale As Single = PixelSnap.SafeDpi(dpi)
            ' Every width is scaled by dpi with a floor, so thin strokes stay visible at low
            ' scale. For example, an outer stroke of 1 at dpi 0.5 becomes max(0.55, 0.5) = 0.55.
            ' The glow blur may fall to zero.
            spec.OuterStrokePx = Math.Max(0.55F, spec.OuterStrokePx * scale)
            spec.InnerStrokePx = Math.Max(0.5F, spec.InnerStrokePx * scale)
            spec.HairlineStrokePx = Math.Max(0.6F, spec.HairlineStrokePx * scale)
            spec.GlowStrokePx = Math.Max(0.55F, spec.GlowStrokePx * scale)
            spec.InnerInsetPx = Math.Max(0.5F, spec.InnerInsetPx * scale)
            spec.GlowBlurSigmaPx = Math.Max(0.0F, spec.GlowBlurSigmaPx * scale)
            Return spec
        End Function

        Private Shared Function BuildContentMaterialPath(materialRect As SKRect, radius As Single, isRtl As Boolean) As SKPath
            Dim path As New SKPath()
            ' The radius is capped at half the material height so the two rounded corners on one
            ' side cannot overlap.
            Dim outerRadius = PixelSnap.SafeRadius(Math.Min(radius, materialRect.Height / 2.0F))
            Using roundRect As New SKRoundRect()
            If isRtl Then
                ' SetRectRadii takes corners in the order upper-left, upper-right, lower-right,
                ' lower-left. RTL rounds the right-hand, seam-side pair, and the other branch
                ' rounds the left-hand pair.
                roundRect.SetRectRadii(materialRect, New SKPoint() {
                    New SKPoint(0.0F, 0.0F),
                    New SKPoint(outerRadius, outerRadius),
                    New SKPoint(outerRadius, outerRadius),
                    New SKPoint(0.0F, 0.0F)
                })
            Else
                roundRect.SetRectRadii(materialRect, New SKPoint() {
                    New SKPoint(outerRadius, outerRadius),
                    New SKPoint(0.0F, 0.0F),
                    New SKPoint(0.0F, 0.0F),
                    New SKPoint(outerRadius, outerRadius)
                })
            End If
            path.AddRoundRect(roundRect, SKPathDirection.Clockwise)
            End Using
            Return path
        End Function

        ''' <summary>
        ''' Multiplies the requested alpha by the tone's alpha over 255, so reveal and disabled
        ''' fades carry into every derived color. The result cannot exceed 255 because both factors
        ''' are at most 255.
        ''' </summary>
        Private Shared Function WithToneAlpha(color As SKColor, alpha As Integer, tone As SKColor) As SKColor
            Return color.WithAlpha(CByte(alpha * CInt(tone.Alpha) \ 255))
        End Function

        ''' <summary>
        ''' The caller owns the returned path and disposes it. Every call site wraps it in Using.
        ''' </summary>
        Private Shared Function BuildOuterCardPath(bounds As SKRect, radius As Single) As SKPath
            Dim path As New SKPath()
            path.AddRoundRect(bounds, radius, radius, SKPathDirection.Clockwise)
            Return path
        End Function

        Private Sub DrawContent(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, layout As StatusBannerChromeLayout, toneColor As SKColor, titleText As String, messageText As String, isRtl As Boolean, dpi As Single)
            ' The badge is drawn even when the text rectangle is too small for text, so an
            ' icon-only banner still shows its state.
            If layout.HasBadge Then DrawIcon(canvas, layout.IconBadgeRect, toneColor, _tone, dpi)
            If layout.TextRect.Width <= 1.0F OrElse layout.TextRect.Height <= 1.0F Then Return
            DrawTextBlock(canvas, ctx, titleText, messageText, layout.TextRect, toneColor, isRtl, dpi)
        End Sub

        Private Sub DrawTextBlock(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, titleText As String, messageText As String, bounds As SKRect, toneColor As SKColor, isRtl As Boolean, dpi As Single)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.Typography Is Nothing OrElse bounds.Width <= 2.0F OrElse bounds.Height <= 2.0F Then Return

            ' The title color is the policy title color mixed 36 percent toward the tone, at alpha
            ' 245 scaled by the tone alpha.
            Dim titleColor = WithToneAlpha(ColorMath.Mix(DRAVOLIOStatusBannerVisualPolicy.ResolveTitleColor(ctx), toneColor, 0.36F), 245, toneColor)
            Dim titlePaint = ctx.Typography.GetPaint(DRAVOLIOTextStyle.Small, titleColor)
            Dim messagePaint = ctx.Typography.GetPaint(DRAVOLIOTextStyle.Body, DRAVOLIOStatusBannerVisualPolicy.ResolveMessageColor(ctx))
            If titlePaint Is Nothing OrElse messagePaint Is Nothing Then Return

            ' The title is requested with a one-line limit and the message with a two-line limit.
            ' An empty wrap result falls back to the raw text, so at least one line is laid out.
            Dim titleLines = DRAVOLIOStatusBannerVisualPolicy.BuildWrappedLines(titleText, titlePaint, bounds.Width, 1)
            Dim messageLines = DRAVOLIOStatusBannerVisualPolicy.BuildWrappedLines(messageText, messagePaint, bounds.Width, 2)
            If titleLines.Count = 0 Then titleLines.Add(titleText)
            If messageLines.Count = 0 Then messageLines.Add(messageText)

            ' Line heights are 1.25 times the text size with floors of 18 and 21 units. For
            ' example, at dpi 1 with sizes 12 and 14 and two message lines: 18 + 4 + 2 × 21 = 64
            ' total. On an 86-high text area centered at 43, drawing starts at 11.
            Dim titleLineHeight = Math.Max(18.0F * dpi, titlePaint.TextSize * 1.25F)
            Dim messageLineHeight = Math.Max(21.0F * dpi, messagePaint.TextSize * 1.25F)
            Dim spacing As Single = 4.0F * dpi
            Dim totalHeight = titleLineHeight + spacing + messageLineHeight * Math.Max(1, messageLines.Count)
            ' The block is centered vertically in the text rectangle. It can start above the
            ' rectangle's top when the content is taller than the space.
            Dim top = bounds.MidY - totalHeight / 2.0F

            DrawLines(canvas, titleLines, titlePaint, bounds, top, titleLineHeight, isRtl)
            top += titleLineHeight + spacing
            DrawLines(canvas, messageLines, messagePaint, bounds, top, messageLineHeight, isRtl)
        End Sub

        Private Shared Sub DrawLines(canvas As SKCanvas, lines As List(Of String), paint As SKPaint, bounds As SKRect, top As Single, lineHeight As Single, isRtl As Boolean)

            If canvas Is Nothing OrElse lines Is Nothing OrElse paint Is Nothing Then Return

            ' Skia ascent is negative, so subtracting it moves the first baseline down from the
            ' line top by the font's ascent.
            Dim baselineTop = top - paint.FontMetrics.Ascent
            For Each line As String In lines
                ' Drawing stops at the first line whose top would lie at or below the bottom, so
                ' at most one line may overflow partially before the rest are dropped.
                If baselineTop + paint.FontMetrics.Ascent >= bounds.Bottom Then Exit For
                ' Empty lines still consume a line height, which keeps later lines in their
                ' expected positions.
                If String.IsNullOrEmpty(line) Then
                    baselineTop += lineHeight
                    Continue For
                End If

                Dim x = bounds.Left
                ' In RTL each line is right-aligned by measuring its shaped width. Otherwise lines
                ' start at the left edge.
                If isRtl Then x = bounds.Right - DRAVOLIOShapedText.MeasureWidth(line, paint)
                ' X and baseline are snapped separately before drawing.
                DRAVOLIOShapedText.Draw(canvas, line, TextInput.DRAVOLIOTextCrispRendering.SnapTextX(x), TextInput.DRAVOLIOTextCrispRendering.SnapBaseline(baselineTop), paint)
                baselineTop += lineHeight
            Next
        End Sub

        Private Shared Sub DrawIcon(canvas As SKCanvas, bounds As SKRect, color As SKColor, tone As DRAVOLIOToastTone, dpi As Single)

            If canvas Is Nothing OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            Dim badgeBounds = bounds
            ' The shadow is the badge oval shifted down by 1.5 units times dpi, but at least 1 px,
            ' so it shows below the disk.
            badgeBounds.Offset(0.0F, Math.Max(1.0F, 1.5F * dpi))
            DRAVOLIOShadowPainter.DrawFlatOvalShadow(canvas, badgeBounds, SKColors.Black.WithAlpha(32))
            Using fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = SKColors.White.WithAlpha(246)
            }
                ' A nearly opaque white disk is drawn over the shadow and ringed with the tone at
                ' alpha 124 (scaled by tone alpha), with a stroke at least 1 px wide.
                canvas.DrawOval(bounds, fillPaint)
            End Using

            Using ringPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, dpi),
                .Color = WithToneAlpha(color, 124, color)
            }
                canvas.DrawOval(bounds, ringPaint)
            End Using

            ' The tone-filled core is 58 percent of the badge's smaller side, and the glyph is
            ' inset 20 percent from each core edge. A 50-unit badge therefore gets a 29-unit core
            ' and a 17.4-unit glyph area.
            Dim core As Single = Math.Min(bounds.Width, bounds.Height) * 0.58F
            Dim coreRect = New SKRect(
                                                bounds.MidX - core / 2.0F,
                                                bounds.MidY - core / 2.0F,
                                                bounds.MidX + core / 2.0F,
                                                bounds.MidY + core / 2.0F)
            Using corePaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = WithToneAlpha(color, 224, color)
            }
                canvas.DrawOval(coreRect, corePaint)
            End Using

            Dim glyphRect = New SKRect(
                                                coreRect.Left + coreRect.Width * 0.2F,
                                                coreRect.Top + coreRect.Height * 0.2F,
                                                coreRect.Right - coreRect.Width * 0.2F,
                                                coreRect.Bottom - coreRect.Height * 0.2F)
            ' The glyph kind comes from the tone and is drawn as a white outline, so it stays
            ' readable on the saturated core.
            DRAVOLIOIconPainter.Draw(canvas, glyphRect, PixelSnap.SafeDpi(dpi), DRAVOLIOStatusBannerVisualPolicy.ResolveIconKind(tone), SKColors.White.WithAlpha(245), DRAVOLIOIconStyle.Outline, Nothing)
        End Sub

        Private Function ResolveTitleText() As String
            ' Title text depends on the tone as well as the stored title. Measurement and drawing
            ' both go through this method so they agree.
            Return DRAVOLIOStatusBannerVisualPolicy.ResolveTitleText(_title, _tone)
        End Function

        Private Function ResolveMessageText() As String
            Return DRAVOLIOStatusBannerVisualPolicy.ResolveMessageText(_message)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The local flag makes a repeated Dispose return at once, and it also blocks later
            ' reveal restarts.
            If _disposedLocal Then Return
            _disposedLocal = True
            If disposing Then
                Try
                    ' The reveal runner is disposed before the painters so no frame callback
                    ' repaints with released resources.
                    StopStatusBannerRevealMotion(True)
                    _primitives.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
                ' Each painter is released in its own Try, so a failure in one does not skip the
                ' other. The base Dispose always runs.
                Try
                    _frameBorder.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub

        Friend Function CreateStatusBannerReadinessManifest() As DRAVOLIOStatusBannerReadinessManifest
            ' The manifest comes from CreateCurrent and reads no state from this instance.
            Return DRAVOLIOStatusBannerReadinessManifest.CreateCurrent()
        End Function

    End Class

End Namespace
