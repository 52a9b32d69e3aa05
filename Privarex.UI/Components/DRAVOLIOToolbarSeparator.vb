Option Strict On
Option Explicit On

Imports SkiaSharp
Imports Privarex.UI.Theming
Imports Privarex.UI.Layout
Imports Privarex.UI.General
Imports Privarex.UI.Architecture

Namespace Components
    Public NotInheritable Class DRAVOLIOToolbarSeparator
        Inherits UI.Controls.DRAVOLIOControlBase
        Implements Composition.IMASLayoutParticipant
        Implements Privarex.UI.Layout.IMASIntrinsicSizeContract
        ''' <summary>
        ''' Resolved once during type initialization. If resolution throws, the type fails to
        ''' initialize and no instance can be created.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToolbarSeparator))

        ''' <summary>
        ''' The preferred and minimum sizes each run a full measurement and keep one field of the
        ''' result, both using the control's current SizeIntent.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(ByVal context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(ByVal context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements Privarex.UI.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim effectiveContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Differs from the spacer only in the fixed maximum taken from the metrics and in the
            ' first Boolean argument, which is False here.
            Return DRAVOLIOSizeResolver.FromMeasured(
                DRAVOLIOIntrinsicControlSizeMetrics.ResolveToolbarSeparatorDesiredSize(),
                DRAVOLIOIntrinsicControlSizeMetrics.ResolveToolbarSeparatorMinimumSize(),
                DRAVOLIOIntrinsicControlSizeMetrics.ResolveToolbarSeparatorMaximumSize(),
                intent,
                effectiveContext,
                False,
                False,
                Nothing,
                Nothing,
                Nothing,
                False)
        End Function

        Private Shared Function CreateSizeContext(ByVal context As Composition.DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' Without a layout context, a default size context comes from EnsureContext(Nothing),
            ' so measuring never needs a caller-supplied context.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal pixelBounds As SKRect)
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            ' Bounds of 1 px or less in either axis draw nothing.
            If pixelBounds.Width <= 1.0F Then Return
            If pixelBounds.Height <= 1.0F Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim x As Single = pixelBounds.MidX
            ' The line is inset 5 DIP at each end. For example, 40 px of height at DPI 2 gives a
            ' line from top + 10 to bottom − 10, which is 20 px long.
            Dim top As Single = pixelBounds.Top + 5.0F * dpi
            Dim bottom As Single = pixelBounds.Bottom - 5.0F * dpi
            Using paint As New SKPaint()
                paint.IsAntialias = True
                paint.Style = SKPaintStyle.Stroke
                ' The stroke stays 1 px at every DPI and uses the muted text color at alpha 55 of
                ' 255.
                paint.StrokeWidth = 1.0F
                paint.Color = ctx.TextColorTheme.MutedText.WithAlpha(55)
                canvas.DrawLine(x, top, x, bottom, paint)
            End Using
        End Sub

        ''' <summary>
        ''' True keeps this purely visual control out of pointer routing.
        ''' </summary>
        Protected Overrides Function ExcludeFromPointerRouting() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Sets the size intent and returns the same instance, so calls can be chained.
        ''' </summary>
        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOToolbarSeparator
            SetSize(sizeIntent)
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' Occupies layout space without drawing or taking input.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOToolbarSpacer
        Inherits UI.Controls.DRAVOLIOControlBase
        Implements Composition.IMASLayoutParticipant
        Implements Privarex.UI.Layout.IMASIntrinsicSizeContract
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToolbarSpacer))

        Friend Function GetPreferredLayoutSize(ByVal context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(ByVal context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements Privarex.UI.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim effectiveContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' The maximum is infinite in both axes, so only the resolver and the size intent bound
            ' how large the spacer becomes.
            Return DRAVOLIOSizeResolver.FromMeasured(
                DRAVOLIOIntrinsicControlSizeMetrics.ResolveToolbarSpacerDesiredSize(),
                DRAVOLIOIntrinsicControlSizeMetrics.ResolveToolbarSpacerMinimumSize(),
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                effectiveContext,
                True,
                False,
                Nothing,
                Nothing,
                Nothing,
                False)
        End Function

        Private Shared Function CreateSizeContext(ByVal context As Composition.DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Intentionally empty, because the spacer contributes only its measured size.
        ''' </summary>
        Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal pixelBounds As SKRect)
        End Sub

        Protected Overrides Function ExcludeFromPointerRouting() As Boolean
            Return True
        End Function

        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOToolbarSpacer
            SetSize(sizeIntent)
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' Shows a single line of text in a rounded, tinted panel, measured from the text and drawn
    ''' with the leading part dropped when it does not fit.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPathDisplayBox
        Inherits UI.Controls.DRAVOLIOControlBase
        Implements Composition.IMASLayoutParticipant
        Implements Privarex.UI.Layout.IMASIntrinsicSizeContract
        ''' <summary>
        ''' Never null, because the Text setter coalesces Nothing to String.Empty.
        ''' </summary>
        Private _text As String = String.Empty
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPathDisplayBox))

        ''' <summary>
        ''' Passing Nothing skips the setter, leaving the text empty.
        ''' </summary>
        Friend Shared Function Create(Optional ByVal text As String = Nothing) As DRAVOLIOPathDisplayBox
            Dim box As New DRAVOLIOPathDisplayBox()
            If text IsNot Nothing Then box.Text = text
            Return box
        End Function

        Friend Sub SetBounds(ByVal bounds As SKRect)
            SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Sub

        Friend Sub SetBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
            ' A negative width or height is treated as zero, so the rect never inverts. For
            ' example, SetBounds(10, 5, −4, 20) gives Left = Right = 10 and Top 5, Bottom 25.
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
        End Sub

        Friend Function WithBounds(ByVal bounds As SKRect) As DRAVOLIOPathDisplayBox
            SetBounds(bounds)
            Return Me
        End Function

        Friend Function WithBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As DRAVOLIOPathDisplayBox
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Friend Function WithText(ByVal value As String) As DRAVOLIOPathDisplayBox
            Text = value
            Return Me
        End Function

        Friend Property Text As String
            Get
                Return _text
            End Get
            Set(ByVal value As String)
                Dim newText As String = If(value, String.Empty)
                ' Ordinal comparison makes Nothing and "" equivalent and avoids an
                ' InvalidateVisual call when nothing changed.
                If String.Equals(_text, newText, StringComparison.Ordinal) Then Return
                _text = newText
                InvalidateVisual()
            End Set
        End Property

        Friend Function GetPreferredLayoutSize(ByVal context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(ByVal context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements Privarex.UI.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim effectiveContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Blank text is measured as "This PC", the same fallback DrawText renders, so the
            ' measured and drawn strings match. The width is unlimited, so the desired size
            ' reflects the full text.
            Dim measuredText As String = If(String.IsNullOrWhiteSpace(_text), "This PC", _text)
            Return DRAVOLIOSizeResolver.FromMeasured(
                DRAVOLIOIntrinsicControlSizeMetrics.ResolvePathDisplayDesiredSize(DRAVOLIOLayoutTextMeasureGateway.Measure(effectiveContext.IntegrationContext, measuredText, UI.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Small, Single.PositiveInfinity, False).Size),
                DRAVOLIOIntrinsicControlSizeMetrics.ResolvePathDisplayMinimumSize(),
                DRAVOLIOIntrinsicControlSizeMetrics.ResolvePathDisplayMaximumSize(),
                intent,
                effectiveContext,
                True,
                False,
                DRAVOLIOIntrinsicControlSizeMetrics.CreatePathDisplayContentInset(),
                DRAVOLIOIntrinsicControlSizeMetrics.CreatePathDisplayVisualOverflowInset(),
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Private Shared Function CreateSizeContext(ByVal context As Composition.DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal pixelBounds As SKRect)
            If canvas Is Nothing Then Return
            If ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' The snapped rect is computed once and shared by the background and the text, so both
            ' line up.
            Dim r As SKRect = PixelSnap.SnapRectHalf(pixelBounds)
            DrawBackground(canvas, ctx, r, dpi)
            DrawText(canvas, ctx, r, dpi)
        End Sub

        Private Sub DrawBackground(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal r As SKRect, ByVal dpi As Single)
            ' Radius is 8 DIP. The fill uses the muted color at alpha 18 and the border at alpha
            ' 45.
            Dim radius As Single = 8 * dpi
            Using fill As New SKPaint()
                fill.IsAntialias = True
                fill.Style = SKPaintStyle.Fill
                fill.Color = ctx.TextColorTheme.MutedText.WithAlpha(18)
                canvas.DrawRoundRect(r, radius, radius, fill)
            End Using

            Using border As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = 1.0F,
                .Color = ctx.TextColorTheme.MutedText.WithAlpha(45)
            }
                canvas.DrawRoundRect(r, radius, radius, border)
            End Using
        End Sub

        Private Sub DrawText(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal r As SKRect, ByVal dpi As Single)
            Dim displayText As String = If(String.IsNullOrWhiteSpace(_text), "This PC", _text)
            ' Text gets 10 DIP of horizontal padding on each side. A box 20 DIP wide or narrower
            ' leaves no room and skips text drawing.
            Dim textBounds As New SKRect(r.Left + 10 * dpi, r.Top, r.Right - 10 * dpi, r.Bottom)
            If textBounds.Width <= 1.0F OrElse textBounds.Height <= 1.0F Then Return

            ' Drawing uses its own paint, Segoe UI at 12 DIP, rather than the Small style used by
            ' MeasureIntrinsicSize.
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .SubpixelText = True,
                .LcdRenderText = True,
                .Color = ctx.TextColorTheme.PrimaryText.WithAlpha(210),
                .TextSize = 12.0F * dpi,
                .Typeface = SKTypeface.FromFamilyName("Segoe UI")
            }
                ' If the named family cannot be loaded, Skia's default typeface is used.
                If paint.Typeface Is Nothing Then paint.Typeface = SKTypeface.[Default]

                Dim fitted As String = FitTextEndEllipsis(displayText, paint, textBounds.Width)
                Dim fontMetrics As SKFontMetrics = paint.FontMetrics
                ' Skia's Ascent is negative, so this centers the ascent-to-descent span on MidY.
                ' For example, MidY 20, Ascent −11 and Descent 3 give 20 − (−8 × 0.5) = 24.
                Dim baselineY As Single = textBounds.MidY - (fontMetrics.Ascent + fontMetrics.Descent) * 0.5F
                ' Rounds the baseline to the nearest half pixel. For example, 24.3 × 2 = 48.6,
                ' which rounds to 49 and gives 24.5.
                baselineY = CSng(System.Math.Round(CDbl(baselineY * 2.0F), MidpointRounding.AwayFromZero) / 2.0R)
                TextRendering.DRAVOLIOShapedText.DrawLeftToRight(canvas, fitted, textBounds.Left, baselineY, paint)
            End Using
        End Sub

        Protected Overrides Function ExcludeFromPointerRouting() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Keeps the end of the text and puts "..." in front, using a binary search for the longest
        ''' suffix that fits maxWidth.
        ''' </summary>
        Private Shared Function FitTextEndEllipsis(ByVal text As String, ByVal paint As SKPaint, ByVal maxWidth As Single) As String
            If String.IsNullOrEmpty(text) Then Return String.Empty
            If paint Is Nothing Then Return text
            If maxWidth <= 1.0F Then Return String.Empty
            If TextRendering.DRAVOLIOShapedText.MeasureWidth(text, paint) <= maxWidth Then Return text
            ' If even "..." alone is too wide, nothing is drawn.
            If TextRendering.DRAVOLIOShapedText.MeasureWidth("...", paint) > maxWidth Then Return String.Empty

            Dim lo As Integer = 0
            Dim hi As Integer = text.Length
            While lo < hi
                ' Rounding the midpoint up guarantees progress. For example, with lo 3 and hi 4,
                ' mid is 4, and a failed fit sets hi to 3, ending the loop.
                Dim mid As Integer = (lo + hi + 1) \ 2
                Dim candidate As String = "..." & text.Substring(text.Length - mid)
                If TextRendering.DRAVOLIOShapedText.MeasureWidth(candidate, paint) <= maxWidth Then
                    lo = mid
                Else
                    hi = mid - 1
                End If
            End While

            ' No suffix fits beside the ellipsis, but the ellipsis itself fit the earlier check.
            If lo <= 0 Then Return "..."
            Return "..." & text.Substring(text.Length - lo)
        End Function

        ''' <summary>
        ''' Sets the size intent and returns the same box for chaining.
        ''' </summary>
        Friend Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOPathDisplayBox
            SetSize(sizeIntent)
            Return Me
        End Function
    End Class
End Namespace
