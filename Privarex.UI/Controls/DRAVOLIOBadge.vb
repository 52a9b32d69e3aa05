' Implements a small status badge that measures and paints itself with SkiaSharp. It hands text
' cleanup, size formulas and colors to DRAVOLIOBadgeVisualPolicy, so layout and painting use the
' same rules. The text, tone and dot-mode setters ignore values that are unchanged. Otherwise they
' restart a short scale pulse and invalidate; text and dot-mode changes also request a layout
' refresh because they change the badge's size. Render draws either a dot or a layered chip, both
' scaled by the current pulse progress, and Dispose stops the pulse runner and releases the
' painter.
Imports System
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Controls
''' <summary>
''' Status badge that shows normalized text, a "999+" overflow count or a plain dot. Every write to
''' Text goes through DRAVOLIOBadgeVisualPolicy.NormalizeText, so _text is always trimmed, has single
''' inner spaces and holds at most 14 characters.
''' </summary>
Public NotInheritable Class DRAVOLIOBadge
    Inherits DRAVOLIOControlBase
    Implements Composition.IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract

    ''' <summary>
    ''' Resolved once for the type and shared by all instances; Render passes it in when computing
    ''' the chip's corner radius.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOBadge))

    ''' <summary>
    ''' Owned by this badge and disposed in Dispose, so it must not be shared with other controls.
    ''' </summary>
    Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter
    Private _text As String = String.Empty
    Private _tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Neutral
    Private _dotOnly As Boolean
    Private _pulseMotionRunner As DRAVOLIOMotionTimelineRunner
    ''' <summary>
    ''' At rest the value is 1, which ResolvePulseRect treats as no scaling; a pulse drives it from
    ''' 0 back to 1.
    ''' </summary>
    Private _pulseProgress As Single = 1.0!
    ''' <summary>
    ''' While False, ResolvePulseRect returns bounds unchanged whatever _pulseProgress holds.
    ''' </summary>
    Private _hasPulseMotion As Boolean
    ''' <summary>
    ''' Set once in Dispose; after that PulseBadgeChangeMotion does nothing, so no new runner can be
    ''' created on a disposed control.
    ''' </summary>
    Private _disposedLocal As Boolean

    Public Sub New()
    End Sub

    Public Shared Function Create(Optional text As String = Nothing,
                                  Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Neutral) As DRAVOLIOBadge
        ' The object initializer writes the fields directly and skips the setters, so a new badge
        ' starts with no pulse, no TextChanged event and no layout request.
        Return New DRAVOLIOBadge With {._text = DRAVOLIOBadgeVisualPolicy.NormalizeText(text), ._tone = tone}
    End Function

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            ' The value is compared after normalizing. For example, setting "  5 " when the text
            ' is already "5" returns early, with no pulse, event or relayout.
            Dim nextValue As String = DRAVOLIOBadgeVisualPolicy.NormalizeText(value)
            If String.Equals(_text, nextValue, StringComparison.Ordinal) Then
                Return
            End If

            _text = nextValue
            PulseBadgeChangeMotion()
            RaiseTextChanged()
            ' Text changes the measured width, so layout must re-run, not just repaint.
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOBadge) & "." & NameOf(Text))
            InvalidateVisual()
        End Set
    End Property

    Public Property Tone As DRAVOLIOToastTone
        Get
            Return _tone
        End Get
        Set(requestedValue As DRAVOLIOToastTone)
            If _tone = requestedValue Then
                Return
            End If

            ' Tone only changes colors, so unlike Text and DotOnly no layout refresh is requested.
            _tone = requestedValue
            PulseBadgeChangeMotion()
            InvalidateVisual()
        End Set
    End Property

    Public Property DotOnly As Boolean
        Get
            Return _dotOnly
        End Get
        Set(requestedValue As Boolean)
            If _dotOnly = requestedValue Then
                Return
            End If

            _dotOnly = requestedValue
            PulseBadgeChangeMotion()
            ' Switching modes swaps between the fixed 12x12 dot size and the text-based size, so
            ' layout must re-run.
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOBadge) & "." & NameOf(DotOnly))
            InvalidateVisual()
        End Set
    End Property

    Public Function WithText(value As String) As DRAVOLIOBadge
        Me.Text = value
        Return Me
    End Function

    Public Function WithTone(value As DRAVOLIOToastTone) As DRAVOLIOBadge
        Me.Tone = value
        Return Me
    End Function

    Public Function WithDotOnly(Optional value As Boolean = True) As DRAVOLIOBadge
        Me.DotOnly = value
        Return Me
    End Function

    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOBadge
        Me.SetSize(sizeIntent)
        Return Me
    End Function

    Friend Function GetPreferredLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize _
        Implements Composition.IMASLayoutParticipant.GetPreferredLayoutSize
        ' Runs a full intrinsic measure and keeps only the desired part; GetMinLayoutSize repeats
        ' the same measure for the minimum.
        Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize _
        Implements Composition.IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) _
        As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        ' Null or partial contexts are filled in first, so the text measurement and the size
        ' resolver always receive a usable context.
        Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)

        ' Dot mode uses one fixed 12x12 size for desired, minimum and maximum with no padding, so
        ' the dot never stretches; it matches the policy's dot minimum.
        If _dotOnly Then
            Dim dotSize As New SkiaSharp.SKSize(12.0!, 12.0!)
            Return DRAVOLIOSizeResolver.FromMeasured(
                dotSize,
                dotSize,
                dotSize,
                intent,
                resolvedContext,
                False,
                False,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End If

        ' From here on _dotOnly is False, so the policy functions take their text branch. For
        ' example, a 22x11 text size gives desired 40x18 and minimum 40x18.
        Dim textSize As SkiaSharp.SKSize = MeasureText(resolvedContext)
        Dim desiredSize As SkiaSharp.SKSize = DRAVOLIOBadgeVisualPolicy.ResolveDesiredSize(textSize, _dotOnly)
        Dim minimumSize As SkiaSharp.SKSize = DRAVOLIOBadgeVisualPolicy.ResolveMinimumSize(textSize, _dotOnly)
        ' Left/right 8 and top/bottom 3 match the insets that BuildContentRect removes before
        ' drawing the text.
        Dim padding As New DRAVOLIOLayoutInset(8.0!, 3.0!, 8.0!, 3.0!)
        Return DRAVOLIOSizeResolver.FromMeasured(
            desiredSize,
            minimumSize,
            New SkiaSharp.SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
            intent,
            resolvedContext,
            False,
            False,
            padding,
            DRAVOLIOLayoutInset.Empty,
            DRAVOLIOLayoutInset.Empty,
            False)
    End Function

    Private Function MeasureText(context As DRAVOLIOSizeContext) As SkiaSharp.SKSize
        ' Measures the render text, not _text, so a count such as "1500" is sized as "999+". The
        ' width is unbounded because the badge text is one line.
        Return DRAVOLIOLayoutTextMeasureGateway.Measure(
            context?.IntegrationContext,
            ResolveRenderText(),
            DRAVOLIOBadgeVisualPolicy.ResolveTextStyle(),
            Single.PositiveInfinity,
            False).Size
    End Function

    Private Shared Function CreateSizeContext(context As Composition.DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        ' With no layout context the default context from EnsureContext is used, the same fallback
        ' that MeasureIntrinsicSize applies.
        If context Is Nothing Then
            Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        End If

        Return context.ToSizeContext()
    End Function

    Protected Overrides Sub Render(canvas As SkiaSharp.SKCanvas,
                                   ctx As DRAVOLIOThemeContext,
                                   pixelBounds As SkiaSharp.SKRect)
        ' Bounds of 1 pixel or less in either direction leave nothing visible to paint.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0! OrElse pixelBounds.Height <= 1.0! Then
            Return
        End If

        Dim dpi As Single = General.PixelSnap.SafeDpi(ctx.Dpi)
        ' The disabled state is folded into the fill alpha here, so the dot, chip, border and text
        ' color all follow it.
        Dim fillColor As SkiaSharp.SKColor = DRAVOLIOBadgeVisualPolicy.ResolveEffectiveFillColor(ctx, _tone, Me.Enabled)

        If _dotOnly Then
            ' The dot is placed inside the unsnapped bounds, and BuildDotRect centers it there.
            DrawDot(canvas, pixelBounds, fillColor, dpi)
            Return
        End If

        ' Snapping happens before the pulse is applied, so the resting chip lands on whole pixels
        ' and only the pulsing frames may fall between them.
        Dim badgeRect As SkiaSharp.SKRect = General.PixelSnap.SnapRect(pixelBounds, dpi)
        If badgeRect.Width <= 1.0! OrElse badgeRect.Height <= 1.0! Then
            Return
        End If

        badgeRect = ResolvePulseRect(badgeRect)
        Dim radius As Single = DRAVOLIOVisualPrimitivesPainter.ResolveSurfaceRadiusPx(_contract, badgeRect, dpi)
        radius = General.PixelSnap.SafeRadius(radius)
        ' The top of the gradient is the fill mixed 20% toward white and the bottom is the fill
        ' mixed 16% toward black, which gives the chip a light-to-dark vertical shade.
        Dim topColor As SkiaSharp.SKColor = Values.ColorMath.Mix(fillColor, SkiaSharp.SKColors.White, 0.2!)
        Dim bottomColor As SkiaSharp.SKColor = Values.ColorMath.Mix(fillColor, SkiaSharp.SKColors.Black, 0.16!)
        Dim baseSpec As DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec =
            DRAVOLIOVisualPrimitivesPainter.BuildChipBaseSpec(topColor, bottomColor, 0.55!, CByte(214), CByte(196), CByte(218))
        Dim fxSpec As New DRAVOLIOVisualPrimitivesPainter.ChipFxSpec With {
            .WashColor = fillColor,
            .WashAlpha = CByte(42),
            .InnerGlossColor = SkiaSharp.SKColors.White,
            .InnerGlossAlpha = CByte(58),
            .InnerGlossFadeT = 0.44!,
            .InnerInsetMul = 0.09!,
            .InnerRadMul = 0.72!
        }
        ' Paint order matters: base, then effects, then border, then text last, so the label is
        ' never covered by the wash or gloss.
        _primitives.DrawChipBaseNoShadow(canvas, badgeRect, radius, dpi, baseSpec)
        _primitives.DrawChipFxSSOT(canvas, badgeRect, radius, dpi, baseSpec, fxSpec)
        DrawBorder(canvas, badgeRect, radius, fillColor, dpi)
        DrawText(canvas, ctx, badgeRect, ResolveTextColor(ctx, fillColor), dpi)
    End Sub

    Private Sub DrawDot(canvas As SkiaSharp.SKCanvas,
                        bounds As SkiaSharp.SKRect,
                        color As SkiaSharp.SKColor,
                        dpi As Single)
        ' Returns an empty rect when the available diameter is 1 pixel or less, and then nothing
        ' is drawn.
        Dim dotRect As SkiaSharp.SKRect = DRAVOLIOBadgeVisualPolicy.BuildDotRect(bounds, dpi)
        If dotRect.IsEmpty Then
            Return
        End If

        dotRect = ResolvePulseRect(dotRect)
        Using fillPaint As New SkiaSharp.SKPaint With {
            .IsAntialias = True,
            .Style = SkiaSharp.SKPaintStyle.Fill,
            .Color = color.WithAlpha(CByte(218))
        }
            canvas.DrawOval(dotRect, fillPaint)
        End Using

        Using strokePaint As New SkiaSharp.SKPaint With {
            .IsAntialias = True,
            .Style = SkiaSharp.SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0!, dpi),
            .Color = Values.ColorMath.Mix(color, SkiaSharp.SKColors.White, 0.28!).WithAlpha(CByte(120))
        }
            canvas.DrawOval(dotRect, strokePaint)
        End Using
    End Sub

    Private Shared Sub DrawBorder(canvas As SkiaSharp.SKCanvas,
                                  bounds As SkiaSharp.SKRect,
                                  radius As Single,
                                  color As SkiaSharp.SKColor,
                                  dpi As Single)
        Using borderPaint As New SkiaSharp.SKPaint With {
            .IsAntialias = True,
            .Style = SkiaSharp.SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0!, dpi),
            .Color = Values.ColorMath.Mix(color, SkiaSharp.SKColors.White, 0.22!).WithAlpha(CByte(120))
        }
            canvas.DrawRoundRect(bounds, radius, radius, borderPaint)
        End Using
    End Sub

    Private Sub DrawText(canvas As SkiaSharp.SKCanvas,
                         ctx As DRAVOLIOThemeContext,
                         bounds As SkiaSharp.SKRect,
                         color As SkiaSharp.SKColor,
                         dpi As Single)
        ' Removes the same 8/3 padding that measurement added. At dpi 1.5 that is 12 pixels on
        ' each side and 4.5 at top and bottom.
        Dim contentRect As SkiaSharp.SKRect = DRAVOLIOBadgeVisualPolicy.BuildContentRect(bounds, dpi)
        If contentRect.Width <= 1.0! OrElse contentRect.Height <= 1.0! Then
            Return
        End If

        Values.TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            ResolveRenderText(),
            contentRect,
            dpi,
            DRAVOLIOBadgeVisualPolicy.ResolveTextStyle(),
            color.WithAlpha(CByte(245)),
            Values.TypographyTextPrimitives.TextAlign.Center,
            False,
            Nothing,
            0.6!,
            CByte(18),
            CByte(0),
            0.75!,
            Nothing,
            Nothing)
    End Sub

    Private Function ResolveRenderText() As String
        Return DRAVOLIOBadgeVisualPolicy.ResolveRenderText(_text)
    End Function

    Private Shared Function ResolveToneColor(ctx As DRAVOLIOThemeContext,
                                             tone As DRAVOLIOToastTone) As SkiaSharp.SKColor
        Return DRAVOLIOBadgeVisualPolicy.ResolveToneColor(ctx, tone)
    End Function

    Private Shared Function ResolveTextColor(ctx As DRAVOLIOThemeContext,
                                             fillColor As SkiaSharp.SKColor) As SkiaSharp.SKColor
        Return DRAVOLIOBadgeVisualPolicy.ResolveTextColor(ctx, fillColor)
    End Function

    Private Shared Function IsLight(color As SkiaSharp.SKColor) As Boolean
        Return CSng(0.2126 * color.Red + 0.7152 * color.Green + 0.0722 * color.Blue) >= 156.0!
    End Function

    Private Sub PulseBadgeChangeMotion()
        If _disposedLocal Then
            Return
        End If

        ' The running pulse is stopped without resetting progress, because the next step restarts
        ' it from 0; rapid changes restart the pulse rather than stacking pulses.
        StopBadgePulseMotion(resetPulse:=False)
        _pulseProgress = 0.0!
        _hasPulseMotion = True

        Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(
            DRAVOLIOMotionTokenId.BadgePulse,
            0.0!,
            1.0!)
        ' The runner calls back to repaint, to apply each frame and to complete; it is kept in a
        ' field so a later change or Dispose can stop it.
        _pulseMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
            Me,
            NameOf(DRAVOLIOBadge) & ".BadgePulse",
            plan,
            AddressOf InvalidateVisual,
            AddressOf ApplyBadgePulseMotionFrame,
            AddressOf CompleteBadgePulseMotionFrame,
            Nothing)
        _pulseMotionRunner.Start()
        InvalidateVisual()
    End Sub

    Private Sub ApplyBadgePulseMotionFrame(frame As DRAVOLIOMotionFrame)
        If frame Is Nothing Then
            Return
        End If

        ' Eased progress is clamped to the range the scale formula expects; each frame repaints
        ' with the new scale.
        _pulseProgress = DRAVOLIOMotionSystem.ClampProgress(frame.EasedProgress)
        _hasPulseMotion = True
        InvalidateVisual()
    End Sub

    Private Sub CompleteBadgePulseMotionFrame(frame As DRAVOLIOMotionFrame)
        ' Completion resets progress to 1 and clears the flag, so the badge returns to its exact
        ' resting size.
        StopBadgePulseMotion(resetPulse:=True)
        InvalidateVisual()
    End Sub

    Private Sub StopBadgePulseMotion(resetPulse As Boolean)
        If _pulseMotionRunner IsNot Nothing Then
            ' The runner is disposed and cleared, so it is never stopped twice and a new pulse
            ' always gets a fresh runner.
            _pulseMotionRunner.Dispose()
            _pulseMotionRunner = Nothing
        End If

        If resetPulse Then
            _pulseProgress = 1.0!
            _hasPulseMotion = False
        End If
    End Sub

    Private Function ResolvePulseRect(bounds As SkiaSharp.SKRect) As SkiaSharp.SKRect
        If Not _hasPulseMotion OrElse bounds.Width <= 1.0! OrElse bounds.Height <= 1.0! Then
            Return bounds
        End If

        Dim progress As Single = DRAVOLIOMotionSystem.ClampProgress(_pulseProgress)
        ' The sine over 0..1 rises from 0 to a peak of 1 at the midpoint and falls back to 0. The
        ' badge grows and then returns, with no jump at the start or end.
        Dim pulse As Single = CSng(Math.Sin(progress * Math.PI))
        ' The peak scale is 1.045. A 40-pixel-wide chip reaches 41.8 pixels at progress 0.5,
        ' growing evenly about its center.
        Dim scaleMultiplier As Single = 1.0! + 0.045! * pulse
        ' Near the ends of the pulse the growth is negligible, so the original rect is returned
        ' unchanged.
        If scaleMultiplier <= 1.0001! Then
            Return bounds
        End If

        Dim centerX As Single = bounds.MidX
        Dim centerY As Single = bounds.MidY
        Dim halfWidth As Single = bounds.Width * scaleMultiplier * 0.5!
        Dim halfHeight As Single = bounds.Height * scaleMultiplier * 0.5!
        Return New SkiaSharp.SKRect(centerX - halfWidth,
                                    centerY - halfHeight,
                                    centerX + halfWidth,
                                    centerY + halfHeight)
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If _disposedLocal Then
            Return
        End If

        ' The flag is set before cleanup, so a second Dispose call, or a pulse requested during
        ' teardown, returns early.
        _disposedLocal = True
        If disposing Then
            Try
                StopBadgePulseMotion(resetPulse:=True)
                _primitives.Dispose()
            Catch ex As Exception
                ' Cleanup errors are handed to the silencer, so MyBase.Dispose still runs.
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try
        End If

        MyBase.Dispose(disposing)
    End Sub

    Private Shared Function NormalizeText(value As String) As String
        Return DRAVOLIOBadgeVisualPolicy.NormalizeText(value)
    End Function
End Class
End Namespace
