' Implements a star-rating control that draws a labelled card with a row of stars and turns
' pointer and keyboard input into a normalized rating value. Render asks DRAVOLIORatingLayoutPlan
' for padding, header and star metrics, then draws the header and the stars. DrawStars records
' each star rectangle and the whole track, and the pointer handlers hit-test against those
' recorded rectangles, so hit testing always follows the most recent paint. Every value change
' goes through SetValueInternal, which either starts a motion runner that animates a separate
' visual value toward the new value or snaps the visual value to it.
Imports System.Collections.Generic
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Imports Screen = System.Windows.Forms.Screen
Imports Keys = System.Windows.Forms.Keys

Namespace Components


#Region "Rating"

    Public NotInheritable Class DRAVOLIORating
        Inherits DRAVOLIOControlBase
        Implements Composition.IMASLayoutParticipant
        Implements Layout.IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by every instance; it feeds the card surface
        ''' drawing and both focus policies.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIORating))

        Private ReadOnly _primitives As New Rendering.DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Snapped star rectangles from the last paint, in left-to-right screen order. It is empty
        ''' until the first render, so pointer input resolves to no star before then.
        ''' </summary>
        Private ReadOnly _starRects As New List(Of SKRect)()

        Private _label As String = "Rating"
        Private _value As Double = 0.0R
        Private _maximum As Integer = 5
        Private _allowHalfValues As Boolean = True
        Private _isReadOnly As Boolean

        ''' <summary>
        ''' A star index of -1 means no star is hovered or pressed. _hoverValue holds the candidate
        ''' value for both hover and press.
        ''' </summary>
        Private _hoverStarIndex As Integer = -1
        Private _pressedStarIndex As Integer = -1
        Private _hoverValue As Double
        Private _contentRect As SKRect = SKRect.Empty
        Private _starTrackRect As SKRect = SKRect.Empty
        Private _valueMotionRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' While _hasVisualValueOverride is set, painting uses _visualValue instead of _value, so
        ''' an animation can show intermediate fills without changing the semantic value.
        ''' </summary>
        Private _visualValue As Double
        Private _hasVisualValueOverride As Boolean
        Private _lastDpi As Single = 1.0F

        ''' <summary>
        ''' The initializer sets Maximum before Value, so the value is normalized against the
        ''' requested maximum rather than the default of five.
        ''' </summary>
        Public Shared Function Create(Optional value As Double = 0.0R, Optional maximum As Integer = 5) As DRAVOLIORating
            Return New DRAVOLIORating With {
                .Maximum = maximum,
                .Value = value
            }
        End Function

        Public Event ValueChanged As EventHandler

        ''' <summary>Visible rating label.</summary>
        Public Property Label As String
            Get
                Return _label
            End Get
            Set(value As String)
                ' Only a label that differs after normalization triggers a layout refresh and
                ' repaint; an equal label is ignored.
                Dim normalized As String = DRAVOLIORatingPolicy.NormalizeLabel(value)
                If String.Equals(_label, normalized, StringComparison.Ordinal) Then Return

                _label = normalized
                Me.RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIORating.Label")
                Me.InvalidateVisual()
            End Set
        End Property

        ''' <summary>Current rating value in the configured scale.</summary>
        Public Property Value As Double
            Get
                Return _value
            End Get
            Set(value As Double)
                ' Set from code, the value snaps into place without animation but still raises
                ' ValueChanged if it moved.
                Me.SetValueInternal(value, True)
            End Set
        End Property

        ''' <summary>Maximum number of stars.</summary>
        Public Property Maximum As Integer
            Get
                Return _maximum
            End Get
            Set(value As Integer)
                Dim normalized As Integer = DRAVOLIORatingPolicy.NormalizeMaximum(value)
                If _maximum = normalized Then Return

                _maximum = normalized
                ' The current value is re-normalized against the new maximum and any running
                ' animation is snapped. ValueChanged is raised whenever the maximum changes, even
                ' if the normalized value stays the same.
                _value = DRAVOLIORatingPolicy.NormalizeValue(_value, _maximum, _allowHalfValues)
                Me.StopValueMotion(True)
                Me.RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIORating.Maximum")
                Me.InvalidateVisual()
                Me.RaiseValueChangedSafe()
            End Set
        End Property

        ''' <summary>Whole-step only mode disables half-star values.</summary>
        Public Property AllowHalfValues As Boolean
            Get
                Return _allowHalfValues
            End Get
            Set(value As Boolean)
                If _allowHalfValues = value Then Return

                _allowHalfValues = value
                ' Re-normalizing through SetValueInternal raises ValueChanged only if the value
                ' moves by 0.001 or more, for example when half-step rounding changes it.
                Me.SetValueInternal(_value, True)
                Me.InvalidateVisual()
            End Set
        End Property

        ''' <summary>Displays rating state without accepting input.</summary>
        Public Property IsReadOnly As Boolean
            Get
                Return _isReadOnly
            End Get
            Set(value As Boolean)
                If _isReadOnly = value Then Return

                _isReadOnly = value
                ' Any hover or press is cleared so that a preview captured before the switch to
                ' read-only does not linger.
                Me.ResetPointerState()
                Me.InvalidateVisual()
            End Set
        End Property

        ''' <summary>Short textual value summary.</summary>
        Public ReadOnly Property ValueText As String
            Get
                ' Built from the semantic value, never from a hover preview or an animated value.
                Return DRAVOLIORatingPolicy.BuildValueText(_value, _maximum, _allowHalfValues)
            End Get
        End Property

        ''' <summary>Sets the rating value and returns the rating.</summary>
        Public Function SetRating(value As Double) As DRAVOLIORating
            Me.Value = value
            Return Me
        End Function

        ''' <summary>Clears the rating to zero and returns the rating.</summary>
        Public Function ClearRating() As DRAVOLIORating
            Me.Value = 0.0R
            Return Me
        End Function

        ''' <summary>Fluent value setter.</summary>
        Public Function WithValue(value As Double) As DRAVOLIORating
            Me.Value = value
            Return Me
        End Function

        ''' <summary>Fluent maximum setter.</summary>
        Public Function WithMaximum(value As Integer) As DRAVOLIORating
            Me.Maximum = value
            Return Me
        End Function

        ''' <summary>Fluent half-value setter.</summary>
        Public Function WithHalfValues(value As Boolean) As DRAVOLIORating
            Me.AllowHalfValues = value
            Return Me
        End Function

        ''' <summary>Fluent read-only setter.</summary>
        Public Function WithReadOnly(value As Boolean) As DRAVOLIORating
            Me.IsReadOnly = value
            Return Me
        End Function

        ''' <summary>Fluent label setter.</summary>
        Public Function WithLabel(value As String) As DRAVOLIORating
            Me.Label = value
            Return Me
        End Function

        ''' <summary>Fluent size setter.</summary>
        Public Function WithSize(sizeIntent As Layout.DRAVOLIOSize) As DRAVOLIORating
            Me.SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            ' Both layout queries build a size context and measure intrinsically; a null measure
            ' context falls back to the default context.
            Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).MinSize
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' The width grows by 31 per star on top of 106 fixed units, with a floor of 260. With
            ' 5 stars that gives 28 + 155 + 78 = 261; with 4 stars it gives 230, so the floor of
            ' 260 applies.
            Dim desiredWidth As Single = System.Math.Max(260.0F, 28.0F + (_maximum * 31.0F) + 78.0F)
            Dim desiredSize As New SKSize(desiredWidth, 92.0F)
            Dim minimumSize As New SKSize(120.0F, 52.0F)
            Dim maximumSize As New SKSize(520.0F, Single.PositiveInfinity)
            Return DRAVOLIOSizeResolver.FromMeasured(desiredSize, minimumSize, maximumSize, intent, resolvedContext, True, False, DRAVOLIOLayoutInset.Small, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty)
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            ' Degenerate bounds of one pixel or less are skipped both before and after snapping,
            ' because snapping can shrink a rectangle.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            _lastDpi = dpi

            Dim snappedBounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If snappedBounds.Width <= 1.0F OrElse snappedBounds.Height <= 1.0F Then
                Return
            End If

            Dim plan As DRAVOLIORatingLayoutPlan = DRAVOLIORatingLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, snappedBounds, Me.SizeIntent, DRAVOLIORatingLayoutPlan.Thresholds), _maximum)
            ' The card surface is drawn before the content check, so the card still appears when
            ' the padding leaves no room for content.
            _primitives.DrawCardSurface(canvas, ctx, snappedBounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)
            ' _contentRect is kept for the mouse handlers, which use it to decide whether a click
            ' inside the card should be consumed.
            _contentRect = PixelSnap.SnapRect(Inset(snappedBounds, plan.PaddingPx), dpi)
            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then
                Return
            End If

            DrawHeader(canvas, ctx, _contentRect, plan)
            DrawStars(canvas, ctx, _contentRect, plan, DRAVOLIORatingPolicy.ResolveRightToLeft())
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, plan As DRAVOLIORatingLayoutPlan)
            ' The header is dropped when the plan hides it, for example in collapsed mode or at
            ' low heights, and then the stars take the full content height.
            If Not plan.ShowHeader OrElse plan.HeaderHeightPx <= 0.0F Then
                Return
            End If

            Dim headerRect As New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
            Dim primaryText As SKColor = DRAVOLIORatingPolicy.ResolvePrimaryTextColor(ctx)
            Dim mutedText As SKColor = DRAVOLIORatingPolicy.ResolveMutedTextColor(ctx)

            ' The label and the value text share one header rectangle: the label is aligned left
            ' and the value text is aligned right at reduced alpha.
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                _label,
                headerRect,
                plan.Dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                primaryText,
                TypographyTextPrimitives.TextAlign.Left)

            If plan.ShowValueText Then
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    ValueText,
                    headerRect,
                    plan.Dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                    mutedText.WithAlpha(168),
                    TypographyTextPrimitives.TextAlign.Right)
            End If
        End Sub

        Private Sub DrawStars(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, plan As DRAVOLIORatingLayoutPlan, isRtl As Boolean)
            ' The rectangles are rebuilt on every paint because size, DPI and maximum can change
            ' between paints.
            _starRects.Clear()

            Dim max As Integer = DRAVOLIORatingPolicy.NormalizeMaximum(_maximum)
            Dim starSize As Single = plan.StarSizePx
            Dim gap As Single = plan.StarGapPx
            ' The track is as wide as the stars plus the gaps between them. For example, 5 stars
            ' of 24 with gaps of 7 give 120 + 28 = 148.
            Dim totalWidth As Single = (max * starSize) + (System.Math.Max(0, max - 1) * gap)
            ' Under right-to-left the track is anchored to the right edge of the content;
            ' otherwise it is anchored to the left edge.
            Dim startX As Single = If(isRtl, content.Right - totalWidth, content.Left)
            ' The stars sit just below the centre of the space left under the header, and never
            ' closer than 3 DIP-scaled pixels to the header.
            Dim top As Single = content.Top + plan.HeaderHeightPx + System.Math.Max(3.0F * plan.Dpi, (content.Height - plan.HeaderHeightPx - starSize) * 0.52F)
            _starTrackRect = PixelSnap.SnapRect(New SKRect(startX, top, startX + totalWidth, top + starSize), plan.Dpi)

            ' The shown value follows a priority order. An animation override wins, then a hover
            ' preview when the control is editable, then the stored value. So hover previews are
            ' not shown while an animation runs.
            Dim displayValue As Double = If(_hasVisualValueOverride, ResolveRenderValue(), If(_hoverStarIndex >= 0 AndAlso Not _isReadOnly, _hoverValue, _value))
            Dim accent As SKColor = DRAVOLIORatingPolicy.ResolveAccentColor(ctx)
            Dim inactive As SKColor = DRAVOLIORatingPolicy.ResolveMutedTextColor(ctx)
            Dim inactiveStroke As SKColor = inactive.WithAlpha(If(Enabled, CByte(72), CByte(92)))

            For index As Integer = 0 To max - 1
                Dim left As Single = startX + (index * (starSize + gap))
                Dim starRect As SKRect = PixelSnap.SnapRect(New SKRect(left, top, left + starSize, top + starSize), plan.Dpi)
                _starRects.Add(starRect)

                ' Under right-to-left the leftmost rectangle stands for the highest star, so the
                ' fill index is mirrored.
                Dim displayIndex As Integer = If(isRtl, max - index - 1, index)
                ' Each star's fill is the displayed value minus its index, clamped to the range 0
                ' to 1. With a value of 3.5, star index 2 gets 1, index 3 gets 0.5 and index 4
                ' gets 0.
                Dim fillAmount As Single = CType(System.Math.Max(0.0R, System.Math.Min(1.0R, displayValue - displayIndex)), Single)
                DrawRatingStar(canvas, starRect, plan, fillAmount, accent, inactiveStroke)
            Next
        End Sub

        Private Sub DrawRatingStar(canvas As SKCanvas, rect As SKRect, plan As DRAVOLIORatingLayoutPlan, fillAmount As Single, accent As SKColor, inactive As SKColor)
            ' Each star is painted in three layers: a base fill in the inactive colour, then the
            ' accent fill clipped to the filled fraction, then an accent outline over both.
            Dim path As SKPath = CreateStarPath(rect)
            Using inactivePaint = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = inactive
            }
                canvas.DrawPath(path, inactivePaint)
            End Using

            If fillAmount > 0.0F Then
                ' Save and Restore scope the clip to the accent fill, so the outline that follows
                ' is drawn over the whole star.
                canvas.Save()
                ' The clip keeps only the leading fillAmount of the star's width (rightmost under
                ' right-to-left), which is how a half value paints a half star.
                Dim fillRect As SKRect = If(DRAVOLIORatingPolicy.ResolveRightToLeft(),
                    New SKRect(rect.Right - (rect.Width * fillAmount), rect.Top, rect.Right, rect.Bottom),
                    New SKRect(rect.Left, rect.Top, rect.Left + (rect.Width * fillAmount), rect.Bottom))
                canvas.ClipRect(fillRect, SKClipOperation.Intersect)
                Using activePaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(If(Enabled, CByte(220), CByte(108)))
                }
                    canvas.DrawPath(path, activePaint)
                End Using
                canvas.Restore()
            End If

            Using strokePaint = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = plan.StarStrokePx,
                .StrokeJoin = SKStrokeJoin.Round,
                .Color = accent.WithAlpha(160)
            }
                canvas.DrawPath(path, strokePaint)
            End Using
            path.Dispose()
        End Sub

        ''' <summary>
        ''' The path is a ten-vertex star that alternates outer and inner radii, starting at the
        ''' top. The first angle is minus 90 degrees and each step adds 36 degrees. The outer radius
        ''' is 0.48 of the shorter side and the inner radius is 0.46 of that, so the star fits just
        ''' inside its rectangle.
        ''' </summary>
        Private Shared Function CreateStarPath(rect As SKRect) As SKPath
            Dim path As New SKPath()
            Dim cx As Single = rect.MidX
            Dim cy As Single = rect.MidY
            Dim outerRadius As Single = System.Math.Min(rect.Width, rect.Height) * 0.48F
            Dim innerRadius As Single = outerRadius * 0.46F

            For pointIndex As Integer = 0 To 9
                Dim radius As Single = If(pointIndex Mod 2 = 0, outerRadius, innerRadius)
                Dim angle As Double = (-System.Math.PI / 2.0R) + ((pointIndex * System.Math.PI) / 5.0R)
                Dim x As Single = cx + CType(System.Math.Cos(angle) * radius, Single)
                Dim y As Single = cy + CType(System.Math.Sin(angle) * radius, Single)
                If pointIndex = 0 Then
                    path.MoveTo(x, y)
                Else
                    path.LineTo(x, y)
                End If
            Next

            path.Close()
            Return path
        End Function

        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            ' Hover previews are only tracked while the control is editable and enabled.
            If _isReadOnly OrElse Not Enabled Then Return

            Dim oldIndex As Integer = _hoverStarIndex
            Dim oldValue As Double = _hoverValue
            Me.ResolvePointerValue(ptPx, _hoverStarIndex, _hoverValue)
            ' A repaint happens only when the hovered star changes or the candidate value moves by
            ' 0.001 or more. Leaving the track resets the index to -1, so the preview falls back
            ' to the stored value.
            If oldIndex <> _hoverStarIndex OrElse Not (Math.Abs(oldValue - _hoverValue) < 0.001) Then
                Me.InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> System.Windows.Forms.MouseButtons.Left Then Return False

            ' When input is disabled, a press inside the card is still reported as handled, but
            ' the value does not change.
            If _isReadOnly OrElse Not Enabled Then
                Return _contentRect.Contains(ptPx.X, ptPx.Y)
            End If

            ' A press over a star records that star and shows its value as a preview; the value is
            ' committed only on release.
            Me.ResolvePointerValue(ptPx, _pressedStarIndex, _hoverValue)

            If _pressedStarIndex >= 0 Then
                _hoverStarIndex = _pressedStarIndex
                Me.InvalidateVisual()
                Return True
            End If

            Return _contentRect.Contains(ptPx.X, ptPx.Y)
        End Function

        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> System.Windows.Forms.MouseButtons.Left Then Return False

            ' The press is cleared before any branch runs, so each release ends the gesture
            ' whatever happens next.
            Dim pressedIndex As Integer = _pressedStarIndex
            _pressedStarIndex = -1

            If _isReadOnly OrElse Not Enabled Then
                Me.InvalidateVisual()
                Return pressedIndex >= 0
            End If

            Dim releasedIndex As Integer = -1
            Dim releasedValue As Double = 0.0R
            Me.ResolvePointerValue(ptPx, releasedIndex, releasedValue)

            ' The value is committed only when the release lands on the same star as the press.
            ' Dragging off the star cancels the change but still consumes the release.
            If pressedIndex >= 0 AndAlso pressedIndex = releasedIndex Then
                Me.SetValueInternal(releasedValue, True, True)
                Me.InvalidateVisual()
                Return True
            End If

            If pressedIndex >= 0 Then
                Me.InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            Me.ResetPointerState()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            Me.ResetPointerState()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            ' Losing host focus drops any press and snaps an in-flight animation to the stored
            ' value.
            _pressedStarIndex = -1
            Me.StopValueMotion(True)
            Me.InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            If Not Enabled OrElse _isReadOnly Then Return False

            ' The keyboard step follows the half-value setting. For example, with half values on
            ' in left-to-right, Right moves the value from 3 to 3.5.
            Dim [step] As Double = If(_allowHalfValues, 0.5R, 1.0R)
            Dim isRtl As Boolean = DRAVOLIORatingPolicy.ResolveRightToLeft()

            Select Case keyCode
                Case Keys.Left
                    ' The horizontal arrows are mirrored under right-to-left so that the arrow
                    ' direction matches the visual direction. Up and Down are never mirrored.
                    Me.SetValueInternal(_value + If(isRtl, [step], -[step]), True, True)
                    Return True

                Case Keys.Right
                    Me.SetValueInternal(_value + If(isRtl, -[step], [step]), True, True)
                    Return True

                Case Keys.Up
                    Me.SetValueInternal(_value + [step], True, True)
                    Return True

                Case Keys.Down
                    Me.SetValueInternal(_value - [step], True, True)
                    Return True

                ' Home, Delete and Backspace all clear the rating; End jumps to the maximum. Each
                ' key change animates and raises ValueChanged.
                Case Keys.Home, Keys.Delete, Keys.Back
                    Me.SetValueInternal(0.0R, True, True)
                    Return True

                Case Keys.End
                    Me.SetValueInternal(_maximum, True, True)
                    Return True

                Case Else
                    Return False
            End Select
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled, False)
        End Function

        ''' <summary>
        ''' Both out-parameters are reset first, so a miss or an unpainted control yields index -1
        ''' and value 0.
        ''' </summary>
        Private Sub ResolvePointerValue(pt As SKPoint, ByRef starIndex As Integer, ByRef ratingValue As Double)
            starIndex = -1
            ratingValue = 0.0R

            If _starRects.Count = 0 OrElse _starTrackRect.Width <= 1.0F OrElse _starTrackRect.Height <= 1.0F Then
                Return
            End If

            If Not _starTrackRect.Contains(pt.X, pt.Y) Then
                Return
            End If

            ' Star width and gap are read from the painted, snapped rectangles rather than from
            ' the plan, so hit testing matches exactly what was drawn.
            Dim starWidth As Single = _starRects(0).Width
            Dim gap As Single = 0.0F
            If _starRects.Count > 1 Then
                gap = System.Math.Max(0.0F, _starRects(1).Left - _starRects(0).Right)
            End If

            Dim isRtl As Boolean = DRAVOLIORatingPolicy.ResolveRightToLeft()
            ratingValue = DRAVOLIORatingPolicy.ValueFromPointerTrack(pt.X, _starTrackRect.Left, starWidth, gap, _maximum, _allowHalfValues, isRtl, starIndex)
        End Sub

        Private Sub ResetPointerState()
            ' The control repaints only when there was hover or press state to clear.
            If _hoverStarIndex >= 0 OrElse _pressedStarIndex >= 0 Then
                _hoverStarIndex = -1
                _pressedStarIndex = -1
                _hoverValue = 0.0R
                Me.InvalidateVisual()
            End If
        End Sub

        Private Sub SetValueInternal(value As Double, shouldRaiseEvent As Boolean, Optional animate As Boolean = False)
            ' Changes smaller than 0.001 after normalization are ignored, which also keeps
            ' duplicate assignments from raising ValueChanged.
            Dim normalized As Double = DRAVOLIORatingPolicy.NormalizeValue(value, _maximum, _allowHalfValues)
            If Math.Abs(_value - normalized) < 0.001 Then Return

            ' The on-screen value is captured before _value is overwritten, so an interrupted
            ' animation restarts from its current position instead of jumping.
            Dim currentDisplayValue As Double = ResolveRenderValue()
            _value = normalized
            If animate Then
                Me.StartValueMotion(currentDisplayValue, normalized)
            Else
                Me.StopValueMotion(True)
            End If
            Me.InvalidateVisual()

            If shouldRaiseEvent Then
                Me.RaiseValueChangedSafe()
            End If
        End Sub

        Private Function ResolveRenderValue() As Double
            If _hasVisualValueOverride Then
                ' Intermediate animated values are normalized with the same rules as the stored
                ' value before they are painted.
                Return DRAVOLIORatingPolicy.NormalizeValue(_visualValue, _maximum, _allowHalfValues)
            End If
            Return _value
        End Function

        Private Sub StartValueMotion(fromValue As Double, toValue As Double)
            ' Any previous runner is disposed without syncing, so the override set just below
            ' continues straight from the captured start value.
            Me.StopValueMotion(False)
            fromValue = DRAVOLIORatingPolicy.NormalizeValue(fromValue, _maximum, _allowHalfValues)
            toValue = DRAVOLIORatingPolicy.NormalizeValue(toValue, _maximum, _allowHalfValues)
            _visualValue = fromValue
            _hasVisualValueOverride = True

            ' The transition plan scales by the distance between the two values, relative to the
            ' maximum, which is floored at 1.
            Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateDistanceScaledTransitionPlan(DRAVOLIOMotionTokenId.ValueChange, CType(fromValue, Single), CType(toValue, Single), System.Math.Max(1, _maximum))
            _valueMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me, "DRAVOLIORating.ValueChange", plan, AddressOf Me.InvalidateVisual, AddressOf Me.ApplyValueMotionFrame, AddressOf Me.CompleteValueMotionFrame)
            _valueMotionRunner.Start()
            Me.InvalidateVisual()
        End Sub

        Private Sub ApplyValueMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return

            _visualValue = DRAVOLIORatingPolicy.NormalizeValue(frame.Value, _maximum, _allowHalfValues)
            _hasVisualValueOverride = True
            Me.InvalidateVisual()
        End Sub

        Private Sub CompleteValueMotionFrame(frame As DRAVOLIOMotionFrame)
            ' On completion the runner is disposed and the visual value snaps to the stored value,
            ' ending the override.
            Me.StopValueMotion(True)
            Me.InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The runner is always disposed. Passing false keeps the current visual override, which
        ''' StartValueMotion relies on; passing true returns painting to the semantic value.
        ''' </summary>
        Private Sub StopValueMotion(syncToSemanticValue As Boolean)
            If _valueMotionRunner IsNot Nothing Then
                _valueMotionRunner.Dispose()
                _valueMotionRunner = Nothing
            End If
            If syncToSemanticValue Then
                _visualValue = _value
                _hasVisualValueOverride = False
            End If
        End Sub

        Private Shared Function Inset(rect As SKRect, insetPx As Single) As SKRect
            Return New SKRect(rect.Left + insetPx, rect.Top + insetPx, rect.Right - insetPx, rect.Bottom - insetPx)
        End Function

        ''' <summary>
        ''' An exception from a ValueChanged handler is passed to the silencer instead of
        ''' propagating into the input or property path that raised the event.
        ''' </summary>
        Private Sub RaiseValueChangedSafe()
            Try
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIORating.ValueChanged", "RaiseValueChangedSafe")
            End Try
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                ' The animation is stopped before the painter is disposed, so no frame callback
                ' can reach disposed resources.
                Me.StopValueMotion(True)
                _primitives.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub


    End Class

    ''' <summary>
    ''' Turns a responsive layout profile and a star count into pixel metrics for padding, header
    ''' height, star size, gap and stroke, plus flags for showing the header and the value text.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORatingLayoutPlan

        ''' <summary>
        ''' These thresholds are passed to the responsive resolver both by Render and by the
        ''' null-profile fallbacks below.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New Layout.DRAVOLIOResponsiveLayoutThresholds(260.0F, 92.0F, 210.0F, 74.0F, 160.0F, 58.0F, 112.0F, 42.0F)

        Friend Shared Function Create(profile As Layout.DRAVOLIOResponsiveLayoutProfile, maximum As Integer) As DRAVOLIORatingLayoutPlan
            ' A null profile is replaced with one resolved from an empty logical size and the
            ' default size intent.
            Dim resolvedProfile As Layout.DRAVOLIOResponsiveLayoutProfile = If(profile, Layout.DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(Layout.DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, Layout.DRAVOLIOSize.Default, Thresholds))
            Dim normalizedMaximum As Integer = DRAVOLIORatingPolicy.NormalizeMaximum(maximum)
            ' Each scale is floored at 0.64, so very small DPI or profile factors cannot shrink
            ' the metrics further.
            Dim dpi As Single = System.Math.Max(0.64F, resolvedProfile.DpiScale)
            Dim chromeScale As Single = System.Math.Max(0.64F, dpi * resolvedProfile.ChromeScale)
            Dim gapScale As Single = System.Math.Max(0.64F, dpi * resolvedProfile.GapScale)
            Dim contentScale As Single = System.Math.Max(0.64F, dpi * resolvedProfile.ContentScale)
            ' The header needs a non-collapsed mode and at least 52 DIP of available height.
            Dim showHeader As Boolean = resolvedProfile.Mode <> Layout.DRAVOLIOResponsiveLayoutMode.Collapsed AndAlso resolvedProfile.AvailableSizeDip.Height >= 52.0F
            Dim gap As Single = 7.0F * gapScale
            Dim maxStarSize As Single = 24.0F * contentScale
            ' This is the star size that would fill the available width after 28 scaled pixels of
            ' padding and the gaps. For example, a width of 300 at scale 1 with 5 stars gives (272
            ' - 28) / 5 = 48.8; that is capped at 24 times the content scale and never drops below
            ' 12.
            Dim widthStarSize As Single = (System.Math.Max(1.0F, resolvedProfile.AvailableBoundsPx.Width - (28.0F * gapScale)) - (System.Math.Max(0, normalizedMaximum - 1) * gap)) / System.Math.Max(1, normalizedMaximum)

            Return New DRAVOLIORatingLayoutPlan(
                resolvedProfile,
                14.0F * gapScale,
                If(showHeader, 22.0F * chromeScale, 0.0F),
                System.Math.Max(12.0F, System.Math.Min(maxStarSize, widthStarSize)),
                gap,
                1.25F * chromeScale,
                showHeader,
                resolvedProfile.Mode = 0 OrElse resolvedProfile.Mode = Layout.DRAVOLIOResponsiveLayoutMode.Dense)
        End Function

        Friend ReadOnly Property ResponsiveProfile As Layout.DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As Layout.DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property PaddingPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property StarSizePx As Single
        Friend ReadOnly Property StarGapPx As Single
        Friend ReadOnly Property StarStrokePx As Single
        Friend ReadOnly Property ShowHeader As Boolean
        Friend ReadOnly Property ShowValueText As Boolean

        ''' <summary>
        ''' The constructor re-validates every metric independently of Create. Dpi falls back to 1
        ''' and is floored at 0.64, star size is floored at 12, stroke is floored at 1, and negative
        ''' or non-finite sizes become 0.
        ''' </summary>
        Private Sub New(profile As Layout.DRAVOLIOResponsiveLayoutProfile, paddingPx As Single, headerHeightPx As Single, starSizePx As Single, starGapPx As Single, starStrokePx As Single, showHeader As Boolean, showValueText As Boolean)
            Dim resolvedProfile As Layout.DRAVOLIOResponsiveLayoutProfile = If(profile, Layout.DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(Layout.DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, Layout.DRAVOLIOSize.Default, Thresholds))
            Me.ResponsiveProfile = resolvedProfile
            Me.Mode = resolvedProfile.Mode
            Me.Dpi = System.Math.Max(0.64F, PositiveOrDefault(resolvedProfile.DpiScale, 1.0F))
            Me.PaddingPx = PositiveOrZero(paddingPx)
            Me.HeaderHeightPx = PositiveOrZero(headerHeightPx)
            Me.StarSizePx = System.Math.Max(12.0F, PositiveOrDefault(starSizePx, 12.0F))
            Me.StarGapPx = PositiveOrZero(starGapPx)
            Me.StarStrokePx = System.Math.Max(1.0F, PositiveOrDefault(starStrokePx, 1.0F))
            Me.ShowHeader = showHeader
            Me.ShowValueText = showValueText
        End Sub

        ''' <summary>
        ''' NaN, infinite, zero and negative values all take the fallback.
        ''' </summary>
        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
            Return value
        End Function

        ''' <summary>
        ''' Unlike PositiveOrDefault, zero is kept here; only NaN, infinite and negative values
        ''' become 0.
        ''' </summary>
        Private Shared Function PositiveOrZero(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

    End Class

#End Region


End Namespace
