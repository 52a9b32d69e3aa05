' Draws a card-shaped callout with a title, a body and an optional pointer arrow, and reports its
' own size to the layout system. Title and body are stored in their whitespace-collapsed form and
' only swapped for default wording when measured or drawn, so measurement and painting always see
' the same strings. MeasureIntrinsicSize and DrawContent share the same padding of 16 left and
' right, 13 top and 14 bottom, and a 5-unit gap between title and body. A reveal animation is
' driven by a motion timeline runner whose callbacks update a progress value, which the last
' painting step reads to draw a fading, inward-moving outline.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Rendering
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Tokens
Imports Privarex.UI.Values
Imports Privarex.UI.Values.Color
Imports Privarex.UI.Values.Color.Surfaces
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports Privarex.UI.TextInput

Namespace Controls

''' <summary>
''' Callout surface for anchored explanatory presentation without popover container semantics.
''' </summary>
Public NotInheritable Class DRAVOLIOCallout
  Inherits DRAVOLIOControlBase
  Implements Privarex.UI.Composition.IMASLayoutParticipant, Privarex.UI.Layout.IMASIntrinsicSizeContract

  ''' <summary>
  ''' Resolved once for the type and shared by all instances; Render passes it to the card surface
  ''' painter.
  ''' </summary>
  Private Shared ReadOnly _contract As Privarex.UI.Architecture.DRAVOLIOResolvedComponentContract =
      Privarex.UI.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCallout))

  Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
  ''' <summary>
  ''' Holds normalized text, which stays empty when unset; the default title and body wording is
  ''' applied only on read, through ResolveTitleText and ResolveMessageText.
  ''' </summary>
  Private _title As String = String.Empty
  Private _text As String = String.Empty
  Private _placement As DRAVOLIOCalloutPlacement = DRAVOLIOCalloutPlacement.Auto
  Private _disposedLocal As Boolean
  Private _calloutRevealRunner As Privarex.UI.Motion.DRAVOLIOMotionTimelineRunner
  ''' <summary>
  ''' Runs from 0 at reveal start to 1 when fully revealed; 1 is also the resting value, so no
  ''' overlay shows outside an animation.
  ''' </summary>
  Private _calloutRevealProgress As Single = 1.0F
  Private _hasCalloutRevealMotion As Boolean

  Public Sub New()
  End Sub

  Public Shared Function Create(Optional title As String = Nothing,
                                Optional text As String = Nothing) As DRAVOLIOCallout
    ' The object initializer writes the fields directly and bypasses the property setters, so no
    ' text-changed event or layout request is raised for a newly built instance.
    Return New DRAVOLIOCallout() With {
        ._title = DRAVOLIOCalloutVisualPolicy.NormalizeTitle(title),
        ._text = DRAVOLIOCalloutVisualPolicy.NormalizeBody(text)
    }
  End Function

  Friend Shared Function [Default]() As DRAVOLIOCallout
    Return Create(Nothing, Nothing)
  End Function

  Public Shadows Property Title As String
    Get
      Return _title
    End Get
    Set(value As String)
      ' Comparison happens after normalization, so "  Hello   world " after "Hello world" changes
      ' nothing and raises no event.
      Dim normalized As String = DRAVOLIOCalloutVisualPolicy.NormalizeTitle(value)
      If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
      _title = normalized
      RaiseTextChanged()
      ' Title height feeds MeasureIntrinsicSize, so layout must be asked to measure again, not
      ' just repaint.
      RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOCallout.Title")
      InvalidateVisual()
    End Set
  End Property

  Public Shadows Property [Text] As String
    Get
      Return _text
    End Get
    Set(value As String)
      Dim normalized As String = DRAVOLIOCalloutVisualPolicy.NormalizeBody(value)
      If String.Equals(_text, normalized, StringComparison.Ordinal) Then Return
      _text = normalized
      RaiseTextChanged()
      RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOCallout.Text")
      InvalidateVisual()
    End Set
  End Property

  Public Property Placement As DRAVOLIOCalloutPlacement
    Get
      Return _placement
    End Get
    Set(value As DRAVOLIOCalloutPlacement)
      Dim normalized As DRAVOLIOCalloutPlacement = DRAVOLIOCalloutVisualPolicy.NormalizePlacement(value)
      ' Only a repaint follows, because MeasureIntrinsicSize never reads the placement and the
      ' arrow is painted outside the measured bounds.
      If _placement = normalized Then Return

      _placement = normalized
      InvalidateVisual()
    End Set
  End Property

  Public Function WithTitle(value As String) As DRAVOLIOCallout
    Title = value
    Return Me
  End Function

  Public Function WithText(value As String) As DRAVOLIOCallout
    [Text] = value
    Return Me
  End Function

  Public Function WithPlacement(value As DRAVOLIOCalloutPlacement) As DRAVOLIOCallout
    Placement = value
    Return Me
  End Function

  Public Function WithSize(sizeIntent As Privarex.UI.Layout.DRAVOLIOSize) As DRAVOLIOCallout
    SetSize(sizeIntent)
    Return Me
  End Function

  Friend Function GetPreferredLayoutSize(context As Privarex.UI.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Privarex.UI.Composition.IMASLayoutParticipant.GetPreferredLayoutSize
    ' Preferred and minimum sizes both run the full measurement and take different parts of the
    ' same result.
    Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
  End Function

  Friend Function GetMinLayoutSize(context As Privarex.UI.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Privarex.UI.Composition.IMASLayoutParticipant.GetMinLayoutSize
    Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
  End Function

  Friend Function MeasureIntrinsicSize(context As Privarex.UI.Layout.DRAVOLIOSizeContext,
                           intent As Privarex.UI.Layout.DRAVOLIOSize) As Privarex.UI.Layout.DRAVOLIOSizeResult Implements Privarex.UI.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
    Dim sizeContext As Privarex.UI.Layout.DRAVOLIOSizeContext = Privarex.UI.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
    ' This is the widest allowed card, 360, minus the 16-unit left and right padding.
    Dim maxTextWidth As Single = 328F
    Dim titleSize As SKSize = MeasureText(sizeContext, ResolveTitleText(), DRAVOLIOTextStyle.Small, maxTextWidth, True)
    Dim bodySize As SKSize = MeasureText(sizeContext, ResolveMessageText(), DRAVOLIOTextStyle.Body, maxTextWidth, True)
    ' Width is the wider text block plus padding, held between 220 and 360; a 250-wide body gives
    ' 282, and a 10-wide body still gives 220.
    Dim desiredWidth As Single = System.Math.Max(220.0F, System.Math.Min(360.0F, System.Math.Max(titleSize.Width, bodySize.Width) + 16.0F + 16.0F))
    ' Title and body heights are capped at 42 and 96 before padding and the 5-unit gap are added;
    ' a 18-high title and 40-high body give 13+18+5+40+14 = 90, and anything smaller is raised to
    ' 72.
    Dim desiredHeight As Single = System.Math.Max(72.0F, 13.0F + System.Math.Min(titleSize.Height, 42.0F) + 5.0F + System.Math.Min(bodySize.Height, 96.0F) + 14.0F)
    desiredHeight = System.Math.Min(220.0F, desiredHeight)
    Return Privarex.UI.Layout.DRAVOLIOSizeResolver.FromMeasured(New SKSize(desiredWidth, desiredHeight),
                                                          New SKSize(220.0F, 72.0F),
                                                          New SKSize(360.0F, 220.0F),
                                                          Privarex.UI.Layout.DRAVOLIOSize.Normalize(intent),
                                                          sizeContext,
                                                          True,
                                                          False,
                                                          New Privarex.UI.Layout.DRAVOLIOLayoutInset(16.0F, 13.0F, 16.0F, 14.0F),
                                                          Privarex.UI.Layout.DRAVOLIOLayoutInset.Empty,
                                                          Privarex.UI.Layout.DRAVOLIOLayoutInset.Empty,
                                                          False)
  End Function

  Private Function MeasureText(context As Privarex.UI.Layout.DRAVOLIOSizeContext,
                               text As String,
                               style As DRAVOLIOTextStyle,
                               maxWidth As Single,
                               allowWrap As Boolean) As SKSize
    ' An empty string becomes a single space, so the measured size still has one line of height
    ' for the style.
    Return Privarex.UI.Layout.DRAVOLIOLayoutTextMeasureGateway.Measure(If(context Is Nothing, Nothing, context.IntegrationContext),
                                                                 If(String.IsNullOrEmpty(text), " ", text),
                                                                 style,
                                                                 maxWidth,
                                                                 allowWrap).Size
  End Function

  Private Shared Function CreateSizeContext(context As Privarex.UI.Composition.DRAVOLIOLayoutMeasureContext) As Privarex.UI.Layout.DRAVOLIOSizeContext
    If context Is Nothing Then
      ' Without a layout context, the default size context from the metrics helper is used, so
      ' measuring still works outside a layout pass.
      Return Privarex.UI.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
    End If

    Return context.ToSizeContext()
  End Function

  Protected Overrides Sub Render(canvas As SKCanvas, ctx As Privarex.UI.Theming.DRAVOLIOThemeContext, pixelBounds As SKRect)
    If canvas Is Nothing OrElse ctx Is Nothing Then Return
    ' Bounds are checked again after snapping, because rounding to device pixels can shrink a thin
    ' rectangle to nothing.
    If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

    Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
    Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
    If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

    ' Paint order matters: the surface goes first, the arrow overlaps its edge, the text sits on
    ' top, and the reveal outline is drawn last so it is not covered.
    _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, Privarex.UI.Theming.DRAVOLIOCardVisualStyle.Secondary)
    DrawArrow(canvas, ctx, bounds, dpi)
    DrawContent(canvas, ctx, bounds, dpi)
    DrawCalloutRevealMotionOverlay(canvas, ctx, bounds, dpi)
  End Sub

  Private Sub DrawContent(canvas As SKCanvas,
                          ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                          bounds As SKRect,
                          dpi As Single)
    ' This padding matches the insets passed to DRAVOLIOSizeResolver in MeasureIntrinsicSize, scaled by
    ' dpi.
    Dim pad As Single = 16.0F * dpi
    Dim contentBounds As New SKRect(bounds.Left + pad,
                                    bounds.Top + 13.0F * dpi,
                                    bounds.Right - pad,
                                    bounds.Bottom - 14.0F * dpi)
    If contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F Then Return

    ' Text is resolved here, so empty title or body fields are drawn with the default wording.
    Dim titleColor As SKColor = ResolveTitleColor(ctx)
    Dim messageColor As SKColor = ResolveMessageColor(ctx)
    Dim title As String = ResolveTitleText()
    Dim message As String = ResolveMessageText()
    ' The title gets a fixed 44-unit band, but the body is moved up below where the title actually
    ' ends.
    Dim titleBounds As New SKRect(contentBounds.Left,
                                  contentBounds.Top,
                                  contentBounds.Right,
                                  contentBounds.Top + 44.0F * dpi)
    Dim bodyBounds As New SKRect(contentBounds.Left,
                                 titleBounds.Bottom + 5.0F * dpi,
                                 contentBounds.Right,
                                 contentBounds.Bottom)
    ' One flag covers both blocks, so title and body always align to the same side.
    Dim isRtl As Boolean = DRAVOLIOCalloutVisualPolicy.ResolveTextIsRtl(title, message)
    Dim titleBottom As Single = DrawWrappedText(canvas,
                                                ctx,
                                                title,
                                                titleBounds,
                                                dpi,
                                                DRAVOLIOTextStyle.Small,
                                                titleColor,
                                                2,
                                                isRtl)
    ' The body starts 5 units below the last title line actually drawn; a one-line title ending 20
    ' units below the content top puts the body at 25, not at 49. The Min keeps the top from
    ' passing the body's bottom.
    bodyBounds.Top = System.Math.Min(bodyBounds.Bottom, titleBottom + 5.0F * dpi)
    DrawWrappedText(canvas,
                    ctx,
                    message,
                    bodyBounds,
                    dpi,
                    DRAVOLIOTextStyle.Body,
                    messageColor,
                    4,
                    isRtl)
  End Sub

  ''' <summary>
  ''' Returns the y of the bottom of the last line drawn, clamped to the bounds, or the top of the
  ''' bounds when nothing can be drawn; DrawContent uses this to place the body.
  ''' </summary>
  Private Function DrawWrappedText(canvas As SKCanvas,
                                   ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                   text As String,
                                   bounds As SKRect,
                                   dpi As Single,
                                   style As DRAVOLIOTextStyle,
                                   color As SKColor,
                                   maxLines As Integer,
                                   isRtl As Boolean) As Single
    If canvas Is Nothing OrElse
       ctx Is Nothing OrElse
       ctx.Typography Is Nothing Then
      Return bounds.Top
    End If

    If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
      Return bounds.Top
    End If

    Dim paint As SKPaint = ctx.Typography.GetPaint(style, color)
    If paint Is Nothing Then
      Return bounds.Top
    End If

    Dim lines As List(Of String) = DRAVOLIOCalloutVisualPolicy.BuildWrappedLines(text,
                                                                            paint,
                                                                            bounds.Width,
                                                                            maxLines)
    If lines Is Nothing OrElse lines.Count = 0 Then
      Return bounds.Top
    End If

    ' Line spacing is 1.25 times the font size, so 14-unit text advances 17.5 per line.
    Dim lineHeight As Single = paint.TextSize * 1.25F

    ' Skia reports ascent as a negative number, so subtracting it puts the first baseline below
    ' the top edge by the font's ascent.
    Dim baseline As Single = bounds.Top - paint.FontMetrics.Ascent
    Dim lastBaseline As Single = baseline
    For i As Integer = 0 To lines.Count - 1
      ' Drawing stops at the first line whose top would lie at or below the bottom, so no line
      ' is drawn wholly outside the bounds, though the last line drawn may extend beyond them.
      If baseline + paint.FontMetrics.Ascent >= bounds.Bottom Then
        Exit For
      End If

      Dim x As Single = bounds.Left
      If isRtl Then
        ' For right-to-left text, each line is measured and placed so that its right end meets the
        ' right edge.
        x = bounds.Right - DRAVOLIOShapedText.MeasureWidth(lines(i), paint)
      End If
      DRAVOLIOShapedText.Draw(canvas, lines(i), DRAVOLIOTextCrispRendering.SnapTextX(x), DRAVOLIOTextCrispRendering.SnapBaseline(baseline), paint)
      lastBaseline = baseline
      baseline += lineHeight
    Next

    ' The result is the descent below the last drawn baseline, which marks the real bottom of the
    ' text.
    Return System.Math.Min(bounds.Bottom, lastBaseline + paint.FontMetrics.Descent)
  End Function

  Private Sub DrawArrow(canvas As SKCanvas,
                        ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                        bounds As SKRect,
                        dpi As Single)
    ' Auto means no arrow is drawn; the other four values pick which side of the card the arrow
    ' points away from.
    Dim placement As DRAVOLIOCalloutPlacement = DRAVOLIOCalloutVisualPolicy.ResolveArrowPlacement(_placement)
    If placement = DRAVOLIOCalloutPlacement.Auto Then Return

    Dim fill As SKColor = ResolveArrowFill(ctx)
    Dim size As Single = 10.0F * dpi
    If size <= 1.0F Then Return

    Using path As New SKPath()
      Select Case placement
        ' Top placement means the callout sits above its target, so the arrow points down from the
        ' bottom edge. The base starts 1 unit inside the edge so the triangle overlaps the card
        ' border with no seam.
        Case DRAVOLIOCalloutPlacement.Top
          path.MoveTo(bounds.MidX - size, bounds.Bottom - 1.0F)
          path.LineTo(bounds.MidX + size, bounds.Bottom - 1.0F)
          path.LineTo(bounds.MidX, bounds.Bottom + size)
        Case DRAVOLIOCalloutPlacement.Bottom
          path.MoveTo(bounds.MidX - size, bounds.Top + 1.0F)
          path.LineTo(bounds.MidX + size, bounds.Top + 1.0F)
          path.LineTo(bounds.MidX, bounds.Top - size)
        Case DRAVOLIOCalloutPlacement.Left
          path.MoveTo(bounds.Right - 1.0F, bounds.MidY - size)
          path.LineTo(bounds.Right - 1.0F, bounds.MidY + size)
          path.LineTo(bounds.Right + size, bounds.MidY)
        Case DRAVOLIOCalloutPlacement.Right
          path.MoveTo(bounds.Left + 1.0F, bounds.MidY - size)
          path.LineTo(bounds.Left + 1.0F, bounds.MidY + size)
          path.LineTo(bounds.Left - size, bounds.MidY)
      End Select
      path.Close()

      Using paint As New SKPaint() With {
          .IsAntialias = True,
          .Style = SKPaintStyle.Fill,
          .Color = fill
      }
        canvas.DrawPath(path, paint)
      End Using
    End Using
  End Sub

  Private Shared Function ResolveTitleColor(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext) As SKColor
    If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
      ' Alpha 245 of 255 leaves the title very slightly transparent; the body below uses 218 so it
      ' reads softer than the title.
      Return ctx.TextColorTheme.PrimaryText.WithAlpha(245)
    End If

    Return Privarex.UI.Values.Color.Text.Primary.WithAlpha(245)
  End Function

  Private Shared Function ResolveMessageColor(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext) As SKColor
    If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
      Return ctx.TextColorTheme.SecondaryText.WithAlpha(218)
    End If

    Return Privarex.UI.Values.Color.Text.Secondary.WithAlpha(218)
  End Function

  Private Shared Function ResolveArrowFill(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext) As SKColor
    If ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing Then
      ' Full alpha keeps the arrow opaque so the card edge does not show through where it
      ' overlaps.
      Return ctx.SurfaceTheme.SurfaceTop.WithAlpha(255)
    End If

    Return Privarex.UI.Values.Color.Surfaces.Type.[Default].SurfaceTop.WithAlpha(255)
  End Function

  Private Function ResolveTitleText() As String
    Return DRAVOLIOCalloutVisualPolicy.ResolveTitleText(_title)
  End Function

  Private Function ResolveMessageText() As String
    Return DRAVOLIOCalloutVisualPolicy.ResolveBodyText(_text)
  End Function

  Friend Function CreateCalloutReadinessManifest() As DRAVOLIOCalloutReadinessManifest
    Return DRAVOLIOCalloutReadinessManifest.CreateCurrent()
  End Function

  Protected Overrides Function WantsKeyboardFocus() As Boolean
    ' The callout only presents text, so it declines both keyboard and pointer focus.
    Return False
  End Function

  Protected Overrides Function WantsPointerFocus() As Boolean
    Return False
  End Function

  Protected Overrides Sub Dispose(disposing As Boolean)
    ' The flag makes repeated Dispose calls do nothing after the first.
    If Not _disposedLocal Then
      _disposedLocal = True
      ' The reveal runner is stopped whether or not managed disposal was requested, so no timeline
      ' callback reaches a disposed control.
      StopCalloutRevealMotion(True)
      If disposing Then
        Try
          _primitives.Dispose()
        Catch ex As Exception
          ' A failure while disposing the painter is swallowed here so that base disposal below
          ' still runs.
          Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                                                                             Nothing,
                                                                             "Dispose",
                                                                             "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\Callout\DRAVOLIOCallout.vb",
                                                                             378)
        End Try
      End If

      MyBase.Dispose(disposing)
    End If
  End Sub

  Friend Sub StartCalloutRevealMotion()
    If _disposedLocal Then Return

    ' A running reveal is stopped without resetting, because progress is set to 0 right after.
    StopCalloutRevealMotion(False)
    _calloutRevealProgress = 0.0F
    _hasCalloutRevealMotion = True

    Dim transitionPlan As Privarex.UI.Motion.DRAVOLIOMotionTransitionPlan =
        Privarex.UI.Motion.DRAVOLIOMotionSystem.CreateTransitionPlan(
            Privarex.UI.Motion.DRAVOLIOMotionTokenId.PanelReveal,
            0.0F,
            1.0F)
    ' When the motion system decides not to animate, the reveal is completed at once: progress
    ' returns to 1 and no outline is drawn.
    If Not transitionPlan.ShouldAnimate Then
      CompleteCalloutRevealMotionFrame(Nothing)
      Return
    End If

    ' The runner calls back into this control: InvalidateVisual to repaint,
    ' ApplyCalloutRevealMotionFrame per frame, and CompleteCalloutRevealMotionFrame at the end.
    _calloutRevealRunner = Privarex.UI.Motion.DRAVOLIOMotionSystem.CreateTimelineRunner(
        Me,
        "DRAVOLIOCallout.PanelReveal",
        transitionPlan,
        AddressOf InvalidateVisual,
        AddressOf ApplyCalloutRevealMotionFrame,
        AddressOf CompleteCalloutRevealMotionFrame,
        Nothing)
    _calloutRevealRunner.Start()
    InvalidateVisual()
  End Sub

  Private Sub ApplyCalloutRevealMotionFrame(frame As Privarex.UI.Motion.DRAVOLIOMotionFrame)
    If frame Is Nothing Then Return

    ' Eased progress is clamped to the 0 to 1 range before the overlay reads it.
    _calloutRevealProgress = Privarex.UI.Motion.DRAVOLIOMotionSystem.ClampProgress(frame.EasedProgress)
    _hasCalloutRevealMotion = True
    InvalidateVisual()
  End Sub

  Private Sub CompleteCalloutRevealMotionFrame(frame As Privarex.UI.Motion.DRAVOLIOMotionFrame)
    ' Finishing disposes the runner and resets progress to 1, so the overlay stops on the next
    ' paint.
    StopCalloutRevealMotion(True)
    InvalidateVisual()
  End Sub

  Private Sub StopCalloutRevealMotion(resetState As Boolean)
    If _calloutRevealRunner IsNot Nothing Then
      _calloutRevealRunner.Dispose()
      _calloutRevealRunner = Nothing
    End If

    If resetState Then
      _calloutRevealProgress = 1.0F
      _hasCalloutRevealMotion = False
    End If
  End Sub

  Private Function IsCalloutRevealMotionActive() As Boolean
    ' All three must hold, so the outline shows only while a runner exists and is still running.
    Return _hasCalloutRevealMotion AndAlso
             _calloutRevealRunner IsNot Nothing AndAlso
             _calloutRevealRunner.IsRunning
  End Function

  Private Sub DrawCalloutRevealMotionOverlay(canvas As SKCanvas,
                                             ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                             bounds As SKRect,
                                             dpi As Single)
    If canvas Is Nothing OrElse
       Not IsCalloutRevealMotionActive() OrElse
       bounds.Width <= 1.0F OrElse
       bounds.Height <= 1.0F Then
      Return
    End If

    Dim progress As Single = Privarex.UI.Motion.DRAVOLIOMotionSystem.ClampProgress(_calloutRevealProgress)
    Dim revealRemainder As Single = 1.0F - progress
    ' Near the end of the reveal, the outline is skipped once it would be almost fully
    ' transparent.
    If revealRemainder <= 0.001F Then Return

    ' The outline moves inward and fades as progress rises; at progress 0.5 and dpi 1, the inset
    ' is 1.5 and the alpha is CInt(58 × 0.5) = 29.
    Dim inset As Single = progress * 3.0F * dpi
    Dim highlightBounds As New SKRect(bounds.Left + inset,
                                      bounds.Top + inset,
                                      bounds.Right - inset,
                                      bounds.Bottom - inset)
    If highlightBounds.Width <= 1.0F OrElse highlightBounds.Height <= 1.0F Then Return

    Dim alpha As Byte = CByte(System.Math.Max(0, System.Math.Min(80, CInt(58.0 * revealRemainder))))
    Dim radius As Single = System.Math.Max(8.0F * dpi, 1.0F)
    Using paint As New SKPaint() With {
        .IsAntialias = True,
        .Style = SKPaintStyle.Stroke,
        .StrokeWidth = System.Math.Max(1.0F, 1.25F * dpi),
        .Color = ResolveCalloutMotionAccent(ctx).WithAlpha(alpha),
        .BlendMode = SKBlendMode.SrcOver
    }
      canvas.DrawRoundRect(highlightBounds, radius, radius, paint)
    End Using
  End Sub

  Private Shared Function ResolveCalloutMotionAccent(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext) As SKColor
    ' The accent comes from the brand primary color first, then the semantic info color, then a
    ' fixed accent.
    If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
      Return ctx.BrandTheme.BrandPrimary
    End If

    If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
      Return ctx.SemanticTheme.Info
    End If

    Return Accent.Accent2
  End Function

End Class

End Namespace
