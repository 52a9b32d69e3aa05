' Draws a non-interactive progress bar whose semantic value lives in a minimum-to-maximum range,
' while the drawn value can trail it through a short animation. Setting Value, Minimum or Maximum
' normalizes through DRAVOLIOProgressBarValuePolicy, raises ValueChanged when the value moves and
' invalidates the control. A Value change also starts a motion runner that feeds animated frames
' into _visualValue, and Render reads that value instead of _value until the run completes or is
' stopped. Layout splits the bounds into an optional label strip, a gap and a progress slot, and
' the contained-field frame insets that slot again to form the track. Recommended and intrinsic
' sizes combine fixed per-size-mode widths and track heights with label and frame allowances
' through DRAVOLIOIntrinsicControlSizeMetrics.
Imports System.ComponentModel
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components
Imports Privarex.UI.Rendering
Imports Privarex.UI.Composition
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.General
Imports Privarex.UI.Theming

Namespace Controls

    ''' <summary>
    ''' Native progress indicator with value semantics and optional container-field frame.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOProgressBar
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type on first use and passed to the renderer on every draw.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOProgressBar))
        ''' <summary>
        ''' Owned by this control and disposed with it in Dispose.
        ''' </summary>
        Private ReadOnly _renderer As New ProgressBarRenderer()

        Private _minimum As Double = 0.0R
        Private _maximum As Double = 100.0R
        ''' <summary>
        ''' Semantic value: what Value, ProgressFraction and ValueChanged listeners see. It changes
        ''' at once, ahead of any animation.
        ''' </summary>
        Private _value As Double = 0.0R
        ''' <summary>
        ''' Animated value that is drawn while _hasVisualValueOverride is True. A syncing
        ''' StopValueMotion copies _value back here and clears the flag, so the two fields only make
        ''' sense together.
        ''' </summary>
        Private _visualValue As Double = 0.0R
        Private _hasVisualValueOverride As Boolean
        ''' <summary>
        ''' Non-null only while a value animation is running; StopValueMotion disposes it and clears
        ''' the field.
        ''' </summary>
        Private _valueMotionRunner As DRAVOLIOMotionTimelineRunner
        Private _visualState As DRAVOLIOProgressBarState = DRAVOLIOProgressBarState.Normal
        Private _label As DRAVOLIOLabel
        Private _labelPlacement As DRAVOLIOProgressBarLabelPlacement = DRAVOLIOProgressBarLabelPlacement.None
        ''' <summary>
        ''' Space between an outside label and the progress slot; it is ignored for InsideCenter and
        ''' None.
        ''' </summary>
        Private _labelGap As Single = 8.0F
        ''' <summary>
        ''' Zero means the placement default applies (28 for Top and Bottom, 110 for Left and
        ''' Right); any positive value overrides both.
        ''' </summary>
        Private _labelExtent As Single = 0.0F
        Private _autoArrangeLabelAlignment As Boolean = True
        Private _sizeMode As DRAVOLIOProgressBarSize = DRAVOLIOProgressBarSize.Default
        Private _frameMode As DRAVOLIOProgressBarFrameMode = DRAVOLIOProgressBarFrameMode.None
        Private _containerSurfaceMaterialKey As String = "surface.material.platform-default"
        Private _containerBorderStrength As DRAVOLIOSurfaceStrength = DRAVOLIOSurfaceStrength.ThemeDefault
        Private _containerSurfaceStrength As DRAVOLIOSurfaceStrength = DRAVOLIOSurfaceStrength.ThemeDefault

        Public Event ValueChanged As EventHandler

        ''' <summary>
        ''' Unlike the Minimum and Maximum setters, this has no early return for unchanged
        ''' endpoints. It always re-normalizes, cancels any running value animation with syncing and
        ''' redraws, and raises ValueChanged only when normalization moved the current value. Each
        ''' endpoint falls back to its own default, 0 or 100.
        ''' </summary>
        Public Sub SetRange(min As Double, max As Double)
            _minimum = NormalizeRangeEndpoint(min, 0.0R)
            _maximum = NormalizeRangeEndpoint(max, 100.0R)

            Dim valueChangedDueToRange As Boolean = NormalizeRange()
            StopValueMotion(True)
            If valueChangedDueToRange Then
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            End If

            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The policy maps the percent onto the current range, and the result then goes through the
        ''' Value setter, so it is normalized, animated and announced like a direct assignment.
        ''' </summary>
        Public Sub SetPercent(percent As Double)
            Value = DRAVOLIOProgressBarValuePolicy.ResolveValueFromPercent(_minimum, _maximum, percent)
        End Sub

        ''' <summary>
        ''' Adds to the semantic value, not the animated one, so rapid calls accumulate even while
        ''' an earlier animation is still running; the setter then normalizes the sum against the
        ''' range.
        ''' </summary>
        Public Sub Increment(Optional stepValue As Double = 1.0R)
            Value += stepValue
        End Sub

        Public Sub Reset()
            Value = _minimum
        End Sub

        Public Sub Complete()
            Value = _maximum
        End Sub

        Public Sub SetState(state As DRAVOLIOProgressBarState)
            VisualState = state
        End Sub
        ''' <summary>
        ''' Forces the label strip to be recomputed and the control redrawn outside the setters that
        ''' normally trigger ArrangeLabel.
        ''' </summary>
        Friend Sub RefreshLabelLayout()
            ArrangeLabel()
            InvalidateVisual()
        End Sub
        ''' <summary>
        ''' Uses the semantic value, so the fraction reaches its new value immediately while the
        ''' drawn bar is still animating.
        ''' </summary>
        Public ReadOnly Property ProgressFraction As Single
            Get
                Return ResolveProgressFraction(_minimum, _maximum, _value)
            End Get
        End Property
        ''' <summary>
        ''' Track rectangle in logical units: the bounds minus any outside label strip and gap, then
        ''' minus the contained-field padding when that frame is on.
        ''' </summary>
        Friend ReadOnly Property ProgressBoundsLogical As SkiaSharp.SKRect
            Get
                Return ResolveTrackBoundsLogical(ResolveProgressSlotBoundsLogical(BoundsLogical))
            End Get
        End Property
        ''' <summary>
        ''' Built from the current size mode, active label placement and frame mode. It uses the
        ''' fixed default gap and label extents, not LabelGap and LabelExtent.
        ''' </summary>
        Friend ReadOnly Property RecommendedSize As SkiaSharp.SKSize
            Get
                Return ResolveRecommendedSize(_sizeMode, ResolveActiveLabelPlacement(), _frameMode)
            End Get
        End Property
        Public Shared Function Create() As DRAVOLIOProgressBar
            Return New DRAVOLIOProgressBar()
        End Function

        ''' <summary>
        ''' Fully configured instance: range 0 to 100, value 0, Normal state, sized to the Default
        ''' recommended size at its current origin.
        ''' </summary>
        Friend Shared Function [Default]() As DRAVOLIOProgressBar
            Return Create().WithRange(0.0R, 100.0R).WithValue(0.0R).Normal().WithSizeMode(DRAVOLIOProgressBarSize.Default).WithRecommendedSize(DRAVOLIOProgressBarSize.Default, 0.0F)
        End Function
        ''' <summary>
        ''' Static counterpart of RecommendedSize for callers without an instance. Each argument is
        ''' normalized first because it has not passed through a validating setter.
        ''' </summary>
        Friend Shared Function GetRecommendedSize(Optional sizeMode As DRAVOLIOProgressBarSize = DRAVOLIOProgressBarSize.Default,
                                                  Optional labelPlacement As DRAVOLIOProgressBarLabelPlacement = DRAVOLIOProgressBarLabelPlacement.None,
                                                  Optional frameMode As DRAVOLIOProgressBarFrameMode = DRAVOLIOProgressBarFrameMode.None) As SkiaSharp.SKSize
            Return ResolveRecommendedSize(NormalizeSizeMode(sizeMode), NormalizeLabelPlacement(labelPlacement), NormalizeFrameMode(frameMode))
        End Function

        ''' <summary>
        ''' The label is arranged right after the bounds change, because the label strip and the
        ''' slot are both carved from these bounds.
        ''' </summary>
        Friend Function SetBounds(bounds As SkiaSharp.SKRect) As DRAVOLIOProgressBar
            SetLocalLayoutBoundsInternal(bounds)
            ArrangeLabel()
            Return Me
        End Function

        Friend Function WithBounds(bounds As SkiaSharp.SKRect) As DRAVOLIOProgressBar
            Return SetBounds(bounds)
        End Function

        ''' <summary>
        ''' A negative width or height collapses to zero so the rectangle never inverts; for
        ''' example, width -5 at x 10 gives Left and Right both equal to 10.
        ''' </summary>
        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOProgressBar
            SetLocalLayoutBoundsInternal(New SkiaSharp.SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
            ArrangeLabel()
            Return Me
        End Function

        Public Function WithRange(min As Double, max As Double) As DRAVOLIOProgressBar
            SetRange(min, max)
            Return Me
        End Function

        Public Function WithValue(value As Double) As DRAVOLIOProgressBar
            Me.Value = value
            Return Me
        End Function

        Public Function WithPercent(percent As Double) As DRAVOLIOProgressBar
            SetPercent(percent)
            Return Me
        End Function

        Public Function WithState(state As DRAVOLIOProgressBarState) As DRAVOLIOProgressBar
            VisualState = state
            Return Me
        End Function

        ''' <summary>
        ''' Placement defaults to Top when omitted. Label is assigned before placement, so the
        ''' placement setter's ArrangeLabel already works on the new label.
        ''' </summary>
        Public Function WithLabel(label As DRAVOLIOLabel, Optional placement As DRAVOLIOProgressBarLabelPlacement = DRAVOLIOProgressBarLabelPlacement.Top) As DRAVOLIOProgressBar
            Me.Label = label
            LabelPlacement = placement
            Return Me
        End Function

        ''' <summary>
        ''' Because placement is reset to None, a label assigned later through the Label property
        ''' alone gets empty bounds until a placement is set again.
        ''' </summary>
        Public Function WithoutLabel() As DRAVOLIOProgressBar
            Me.Label = Nothing
            LabelPlacement = DRAVOLIOProgressBarLabelPlacement.None
            Return Me
        End Function

        Public Function WithLabelPlacement(placement As DRAVOLIOProgressBarLabelPlacement) As DRAVOLIOProgressBar
            LabelPlacement = placement
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithLabelGap(gap As Single) As DRAVOLIOProgressBar
            LabelGap = gap
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithLabelExtent(extent As Single) As DRAVOLIOProgressBar
            LabelExtent = extent
            Return Me
        End Function

        Public Function WithAutoArrangeLabelAlignment(value As Boolean) As DRAVOLIOProgressBar
            AutoArrangeLabelAlignment = value
            Return Me
        End Function

        ''' <summary>
        ''' The intent is normalized once and used for both the base size and the mapped SizeMode,
        ''' so they agree. Only Compact and Large intents get their own size mode; everything else
        ''' maps to Default.
        ''' </summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOProgressBar
            Dim normalizedIntent As DRAVOLIOSize = DRAVOLIOSize.Normalize(sizeIntent)
            SetSize(normalizedIntent)
            SizeMode = MapSizeIntentToProgressBarSize(normalizedIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Keeps SizeMode aligned when the size intent changes through the base class rather than
        ''' through WithSize.
        ''' </summary>
        Friend Overrides Sub OnSizeIntentChanged(previousIntent As DRAVOLIOSize, nextIntent As DRAVOLIOSize)
            MyBase.OnSizeIntentChanged(previousIntent, nextIntent)
            SizeMode = MapSizeIntentToProgressBarSize(nextIntent)
        End Sub

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithSizeMode(sizeMode As DRAVOLIOProgressBarSize) As DRAVOLIOProgressBar
            Me.SizeMode = sizeMode
            Return Me
        End Function

        Public Function WithFrameMode(frameMode As DRAVOLIOProgressBarFrameMode) As DRAVOLIOProgressBar
            Me.FrameMode = frameMode
            Return Me
        End Function

        ''' <summary>
        ''' Turns on the contained-field frame. It insets the track inside the slot and adds 8
        ''' logical units of reserve to label extent limits and size calculations.
        ''' </summary>
        Public Function WithContainedField() As DRAVOLIOProgressBar
            Return WithFrameMode(DRAVOLIOProgressBarFrameMode.ContainedField)
        End Function

        Public Function WithoutFrame() As DRAVOLIOProgressBar
            Return WithFrameMode(DRAVOLIOProgressBarFrameMode.None)
        End Function

        Public Function WithContainerSurfaceMaterial(materialKey As String) As DRAVOLIOProgressBar
            ContainerSurfaceMaterialKey = materialKey
            Return Me
        End Function

        Public Function WithContainerStrengths(border As DRAVOLIOSurfaceStrength, surface As DRAVOLIOSurfaceStrength) As DRAVOLIOProgressBar
            ContainerBorderStrength = border
            ContainerSurfaceStrength = surface
            Return Me
        End Function
        ''' <summary>
        ''' Resizes in place. Left and Top stay, width is the override when positive or else the
        ''' recommended width, and height is always the recommended height. For example, Default
        ''' mode with no label or frame and override 0 feeds width 300 and track height 30 into the
        ''' metrics helper.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function ApplyRecommendedSize(Optional widthOverride As Single = 0.0F) As DRAVOLIOProgressBar
            Dim metrics As SkiaSharp.SKSize = RecommendedSize
            Dim width As Single = If(widthOverride > 0.0F, widthOverride, metrics.Width)
            SetLocalLayoutBoundsInternal(New SkiaSharp.SKRect(BoundsLogical.Left, BoundsLogical.Top, BoundsLogical.Left + Math.Max(0.0F, width), BoundsLogical.Top + Math.Max(0.0F, metrics.Height)))
            ArrangeLabel()
            Return Me
        End Function
        ''' <summary>
        ''' SizeMode is set first because RecommendedSize reads it. The SizeMode setter on its own
        ''' only invalidates and never changes the bounds.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithRecommendedSize(Optional sizeMode As DRAVOLIOProgressBarSize = DRAVOLIOProgressBarSize.Default,
                                            Optional widthOverride As Single = 0.0F) As DRAVOLIOProgressBar
            Me.SizeMode = sizeMode
            Return ApplyRecommendedSize(widthOverride)
        End Function
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithDefaultRecommendedSize(Optional widthOverride As Single = 0.0F) As DRAVOLIOProgressBar
            Return WithRecommendedSize(DRAVOLIOProgressBarSize.Default, widthOverride)
        End Function

        ''' <summary>
        ''' Follows the same size rules as ApplyRecommendedSize, but places the control at x and y
        ''' instead of keeping its current origin.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithRecommendedBounds(x As Single,
                                              y As Single,
                                              Optional sizeMode As DRAVOLIOProgressBarSize = DRAVOLIOProgressBarSize.Default,
                                              Optional widthOverride As Single = 0.0F) As DRAVOLIOProgressBar
            Me.SizeMode = sizeMode
            Dim metrics As SkiaSharp.SKSize = RecommendedSize
            Dim width As Single = If(widthOverride > 0.0F, widthOverride, metrics.Width)
            Return WithBounds(x, y, Math.Max(0.0F, width), Math.Max(0.0F, metrics.Height))
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithDefaultBounds(x As Single,
                                          y As Single,
                                          Optional widthOverride As Single = 0.0F) As DRAVOLIOProgressBar
            Return WithRecommendedBounds(x, y, DRAVOLIOProgressBarSize.Default, widthOverride)
        End Function
        Public Function Normal() As DRAVOLIOProgressBar
            Return WithState(DRAVOLIOProgressBarState.Normal)
        End Function

        Public Function Success() As DRAVOLIOProgressBar
            Return WithState(DRAVOLIOProgressBarState.Success)
        End Function

        Public Function Warning() As DRAVOLIOProgressBar
            Return WithState(DRAVOLIOProgressBarState.Warning)
        End Function

        Public Function Danger() As DRAVOLIOProgressBar
            Return WithState(DRAVOLIOProgressBarState.Danger)
        End Function

        Public Function IncrementBy(Optional stepValue As Double = 1.0R) As DRAVOLIOProgressBar
            Increment(stepValue)
            Return Me
        End Function

        Public Function ResetProgress() As DRAVOLIOProgressBar
            Reset()
            Return Me
        End Function

        Public Function CompleteProgress() As DRAVOLIOProgressBar
            Complete()
            Return Me
        End Function

        ''' <summary>
        ''' A null handler is ignored, so chained configuration can pass an optional callback
        ''' without a check.
        ''' </summary>
        Friend Function OnValueChanged(handler As EventHandler) As DRAVOLIOProgressBar
            If handler IsNot Nothing Then
                AddHandler ValueChanged, handler
            End If
            Return Me
        End Function

        ''' <summary>
        ''' The wrapper reads Value and ProgressFraction when the event fires, so the action gets
        ''' the already-updated semantic value and its fraction, not the animated one. The wrapper
        ''' delegate is not stored, so it cannot be removed later with RemoveHandler.
        ''' </summary>
        Friend Function OnValueChanged(action As Action(Of DRAVOLIOProgressBar, Double, Single)) As DRAVOLIOProgressBar
            If action Is Nothing Then
                Return Me
            End If

            AddHandler ValueChanged, Sub()
                                         action(Me, Value, ProgressFraction)
                                     End Sub
            Return Me
        End Function

        ''' <summary>
        ''' Writes back whatever endpoints and value the policy snapshot returns. It returns True
        ''' when the value moved beyond the policy's NearlyEqual tolerance, and callers use that to
        ''' decide whether to raise ValueChanged.
        ''' </summary>
        Private Function NormalizeRange() As Boolean
            Dim previousValue As Double = _value
            Dim snapshot As DRAVOLIOProgressBarRangeSnapshot = DRAVOLIOProgressBarValuePolicy.NormalizeRange(_minimum, _maximum, _value)
            _minimum = snapshot.Minimum
            _maximum = snapshot.Maximum
            _value = snapshot.Value
            Return Not NearlyEqual(previousValue, _value)
        End Function

        ''' <summary>
        ''' These thin wrappers keep every numeric rule in DRAVOLIOProgressBarValuePolicy, so the
        ''' setters and the layout code share one definition.
        ''' </summary>
        Private Shared Function NormalizeRangeEndpoint(value As Double, fallback As Double) As Double
            Return DRAVOLIOProgressBarValuePolicy.NormalizeRangeEndpoint(value, fallback)
        End Function

        Private Shared Function NormalizePercent(value As Double) As Double
            Return DRAVOLIOProgressBarValuePolicy.NormalizePercent(value)
        End Function

        Private Shared Function ResolveProgressFraction(minimum As Double, maximum As Double, value As Double) As Single
            Return DRAVOLIOProgressBarValuePolicy.ResolveProgressFraction(minimum, maximum, value)
        End Function

        Private Shared Function Clamp(v As Double, mn As Double, mx As Double) As Double
            Return DRAVOLIOProgressBarValuePolicy.Clamp(v, mn, mx)
        End Function

        ''' <summary>
        ''' Used for LabelGap and LabelExtent, so both are stored only after the policy's extent
        ''' normalization.
        ''' </summary>
        Private Shared Function SafeNonNegative(value As Single) As Single
            Return DRAVOLIOProgressBarValuePolicy.NormalizeLogicalExtent(value)
        End Function

        Private Shared Function NearlyEqual(a As Single, b As Single) As Boolean
            Return DRAVOLIOProgressBarValuePolicy.NearlyEqual(a, b)
        End Function

        Private Shared Function NearlyEqual(a As Double, b As Double) As Boolean
            Return DRAVOLIOProgressBarValuePolicy.NearlyEqual(a, b)
        End Function

        ''' <summary>
        ''' Returns the policy's current manifest; nothing about this instance feeds into it.
        ''' </summary>
        Friend Function CreateProgressBarReadinessManifest() As DRAVOLIOProgressBarReadinessManifest
            Return DRAVOLIOProgressBarReadinessManifest.CreateCurrent()
        End Function
        ''' <summary>
        ''' The value animation is stopped and its runner disposed before the renderer. The label's
        ''' TextChanged handler is detached so the label no longer calls back into this control.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                StopValueMotion(True)
                If _label IsNot Nothing Then
                    RemoveHandler _label.TextChanged, AddressOf OnLabelContentChanged
                    _label = Nothing
                End If
                _renderer.Dispose()
            End If

            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' A text change can change how the label fits its box, so the label is re-arranged and the
        ''' control redrawn.
        ''' </summary>
        Private Sub OnLabelContentChanged(sender As Object, e As EventArgs)
            ArrangeLabel()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Yields None whenever there is no label, so layout and sizing never reserve label space
        ''' when no label is set.
        ''' </summary>
        Private Function ResolveActiveLabelPlacement() As DRAVOLIOProgressBarLabelPlacement
            If _label Is Nothing Then Return DRAVOLIOProgressBarLabelPlacement.None
            Return If(_labelPlacement = DRAVOLIOProgressBarLabelPlacement.None, DRAVOLIOProgressBarLabelPlacement.None, _labelPlacement)
        End Function

        ''' <summary>
        ''' Outside placements get a strip cut from the owner bounds. With placement None the label
        ''' is given an empty rectangle rather than being removed. Alignment is applied only while
        ''' AutoArrangeLabelAlignment is on, so alignment set by hand survives re-layout when it is
        ''' off.
        ''' </summary>
        Private Sub ArrangeLabel()
            If _label Is Nothing Then Return

            Dim placement As DRAVOLIOProgressBarLabelPlacement = ResolveActiveLabelPlacement()
            If placement = DRAVOLIOProgressBarLabelPlacement.None Then
                ApplyLabelBoundsIfChanged(SkiaSharp.SKRect.Empty)
                Return
            End If

            Dim labelBounds As SkiaSharp.SKRect = ResolveLabelBoundsLogical(BoundsLogical, placement)
            ApplyLabelBoundsIfChanged(labelBounds)
            If _autoArrangeLabelAlignment Then
                ApplyLabelAlignment(placement)
            End If
        End Sub
        ''' <summary>
        ''' Skips the label's layout call when every edge moved by 0.01 logical units or less, so
        ''' repeated ArrangeLabel calls do not re-lay out an unchanged label.
        ''' </summary>
        Private Sub ApplyLabelBoundsIfChanged(bounds As SkiaSharp.SKRect)
            If _label Is Nothing Then Return
            If SameRect(_label.BoundsLogical, bounds) Then Return

            _label.SetLocalLayoutBoundsInternal(bounds)
        End Sub

        Private Shared Function SameRect(left As SkiaSharp.SKRect, right As SkiaSharp.SKRect) As Boolean
            Return Math.Abs(left.Left - right.Left) <= 0.01F AndAlso
                   Math.Abs(left.Top - right.Top) <= 0.01F AndAlso
                   Math.Abs(left.Right - right.Right) <= 0.01F AndAlso
                   Math.Abs(left.Bottom - right.Bottom) <= 0.01F
        End Function

        ''' <summary>
        ''' Side labels align toward the bar: a Left label is right-aligned and a Right label
        ''' left-aligned. Top, Bottom and InsideCenter are centred, and every case centres
        ''' vertically.
        ''' </summary>
        Private Sub ApplyLabelAlignment(placement As DRAVOLIOProgressBarLabelPlacement)
            If _label Is Nothing Then Return

            Select Case placement
                Case DRAVOLIOProgressBarLabelPlacement.Left
                    _label.HorizontalAlignment = DRAVOLIOHorizontalAlignment.Right
                    _label.VerticalAlignment = DRAVOLIOVerticalAlignment.Center
                Case DRAVOLIOProgressBarLabelPlacement.Right
                    _label.HorizontalAlignment = DRAVOLIOHorizontalAlignment.Left
                    _label.VerticalAlignment = DRAVOLIOVerticalAlignment.Center
                Case Else
                    _label.HorizontalAlignment = DRAVOLIOHorizontalAlignment.Center
                    _label.VerticalAlignment = DRAVOLIOVerticalAlignment.Center
            End Select
        End Sub

        ''' <summary>
        ''' Example with the default gap 8 and extent 28, no frame, owner (0,0,300,66): Top gives
        ''' (0,0,300,28) and Bottom gives (0,38,300,66). InsideCenter reuses the track rectangle, so
        ''' the text sits over the bar itself.
        ''' </summary>
        Private Function ResolveLabelBoundsLogical(owner As SkiaSharp.SKRect, placement As DRAVOLIOProgressBarLabelPlacement) As SkiaSharp.SKRect
            If owner.Width <= 0.0F OrElse owner.Height <= 0.0F Then
                Return New SkiaSharp.SKRect(0, 0, 0, 0)
            End If

            Dim gap As Single = ResolveOutsideGap(placement)
            Dim extent As Single = ResolveSafeLabelExtent(owner, placement, gap)

            Select Case placement
                Case DRAVOLIOProgressBarLabelPlacement.Top
                    Return New SkiaSharp.SKRect(owner.Left, owner.Top, owner.Right, owner.Top + extent)
                Case DRAVOLIOProgressBarLabelPlacement.Bottom
                    Return New SkiaSharp.SKRect(owner.Left, owner.Bottom - extent, owner.Right, owner.Bottom)
                Case DRAVOLIOProgressBarLabelPlacement.Left
                    Return New SkiaSharp.SKRect(owner.Left, owner.Top, owner.Left + extent, owner.Bottom)
                Case DRAVOLIOProgressBarLabelPlacement.Right
                    Return New SkiaSharp.SKRect(owner.Right - extent, owner.Top, owner.Right, owner.Bottom)
                Case DRAVOLIOProgressBarLabelPlacement.InsideCenter
                    Return ResolveTrackBoundsLogical(ResolveProgressSlotBoundsLogical(owner))
                Case Else
                    Return New SkiaSharp.SKRect(0, 0, 0, 0)
            End Select
        End Function
        ''' <summary>
        ''' Complement of ResolveLabelBoundsLogical, using the same gap and capped extent so the
        ''' label strip and the slot never overlap. In the Top example above, the slot is
        ''' (0,36,300,66): 30 high after the 28-unit label and the 8-unit gap.
        ''' </summary>
        Private Function ResolveProgressSlotBoundsLogical(owner As SkiaSharp.SKRect) As SkiaSharp.SKRect
            If owner.Width <= 0.0F OrElse owner.Height <= 0.0F Then
                Return owner
            End If

            Dim placement As DRAVOLIOProgressBarLabelPlacement = ResolveActiveLabelPlacement()
            If placement = DRAVOLIOProgressBarLabelPlacement.None OrElse placement = DRAVOLIOProgressBarLabelPlacement.InsideCenter Then
                Return owner
            End If

            Dim gap As Single = ResolveOutsideGap(placement)
            Dim extent As Single = ResolveSafeLabelExtent(owner, placement, gap)

            Select Case placement
                Case DRAVOLIOProgressBarLabelPlacement.Top
                    Return New SkiaSharp.SKRect(owner.Left, owner.Top + extent + gap, owner.Right, owner.Bottom)
                Case DRAVOLIOProgressBarLabelPlacement.Bottom
                    Return New SkiaSharp.SKRect(owner.Left, owner.Top, owner.Right, owner.Bottom - extent - gap)
                Case DRAVOLIOProgressBarLabelPlacement.Left
                    Return New SkiaSharp.SKRect(owner.Left + extent + gap, owner.Top, owner.Right, owner.Bottom)
                Case DRAVOLIOProgressBarLabelPlacement.Right
                    Return New SkiaSharp.SKRect(owner.Left, owner.Top, owner.Right - extent - gap, owner.Bottom)
                Case Else
                    Return owner
            End Select
        End Function

        ''' <summary>
        ''' Insets only in ContainedField mode. It falls back to the unchanged slot when the padding
        ''' is zero or would leave no positive width or height.
        ''' </summary>
        Private Function ResolveTrackBoundsLogical(progressSlot As SkiaSharp.SKRect) As SkiaSharp.SKRect
            If progressSlot.Width <= 0.0F OrElse progressSlot.Height <= 0.0F Then
                Return progressSlot
            End If

            If _frameMode <> DRAVOLIOProgressBarFrameMode.ContainedField Then
                Return progressSlot
            End If

            Dim containerPadding As Single = ResolveContainerPaddingLogical(progressSlot)
            If containerPadding <= 0.0F Then
                Return progressSlot
            End If

            Dim trackBounds As SkiaSharp.SKRect = progressSlot
            trackBounds.Inflate(-containerPadding, -containerPadding)
            If trackBounds.Width <= 0.0F OrElse trackBounds.Height <= 0.0F Then
                Return progressSlot
            End If

            Return trackBounds
        End Function

        ''' <summary>
        ''' Padding is 4 logical units unless the slot is too small to keep an interior at least 8
        ''' high and 48 wide; then it shrinks to what fits. Example: a 300x30 slot gives min(11,
        ''' 126) = 11, capped to 4. A 300x14 slot gives (14-8)/2 = 3, and a slot 8 or less high
        ''' gives 0.
        ''' </summary>
        Private Shared Function ResolveContainerPaddingLogical(progressSlot As SkiaSharp.SKRect) As Single
            Const preferredPaddingLogical As Single = 4.0F
            Const minimumFittedInteriorHeightLogical As Single = 8.0F
            Const minimumFittedInteriorWidthLogical As Single = 48.0F

            Dim paddingFromVerticalSpace As Single = Math.Max(0.0F, (progressSlot.Height - minimumFittedInteriorHeightLogical) * 0.5F)
            Dim paddingFromHorizontalSpace As Single = Math.Max(0.0F, (progressSlot.Width - minimumFittedInteriorWidthLogical) * 0.5F)
            Return Math.Max(0.0F, Math.Min(preferredPaddingLogical, Math.Min(paddingFromVerticalSpace, paddingFromHorizontalSpace)))
        End Function

        ''' <summary>
        ''' Extra reserve for the frame in label limits and size metrics: 8 logical units with
        ''' ContainedField, otherwise 0.
        ''' </summary>
        Private Shared Function ResolveFrameExtraLogical(frameMode As DRAVOLIOProgressBarFrameMode) As Single
            Return If(NormalizeFrameMode(frameMode) = DRAVOLIOProgressBarFrameMode.ContainedField, 8.0F, 0.0F)
        End Function

        ''' <summary>
        ''' The configured LabelGap applies only to outside placements. InsideCenter overlays the
        ''' track and None has no label, so both get no gap.
        ''' </summary>
        Private Function ResolveOutsideGap(placement As DRAVOLIOProgressBarLabelPlacement) As Single
            Select Case placement
                Case DRAVOLIOProgressBarLabelPlacement.Top,
                     DRAVOLIOProgressBarLabelPlacement.Bottom,
                     DRAVOLIOProgressBarLabelPlacement.Left,
                     DRAVOLIOProgressBarLabelPlacement.Right
                    Return _labelGap
                Case Else
                    Return 0.0F
            End Select
        End Function

        ''' <summary>
        ''' Caps the label so the slot keeps at least 8 units of height for Top and Bottom, or 48
        ''' units of width for Left and Right, plus the frame reserve and the gap. Example: Top
        ''' label, owner 40 high, ContainedField, gap 8: the reserve is 16, available space is
        ''' 40-16-8 = 16, so the default 28 shrinks to 16. Available space is floored at 0, so the
        ''' result is never negative.
        ''' </summary>
        Private Function ResolveSafeLabelExtent(owner As SkiaSharp.SKRect, placement As DRAVOLIOProgressBarLabelPlacement, gap As Single) As Single
            Dim labelExtent As Single = ResolveLabelExtent(placement)
            Dim frameExtra As Single = ResolveFrameExtraLogical(_frameMode)

            Select Case placement
                Case DRAVOLIOProgressBarLabelPlacement.Top,
                     DRAVOLIOProgressBarLabelPlacement.Bottom
                    Dim minimumHeightReserve As Single = 8.0F + frameExtra
                    Dim availableHeight As Single = Math.Max(0.0F, owner.Height - minimumHeightReserve - gap)
                    Return Math.Min(labelExtent, availableHeight)
                Case DRAVOLIOProgressBarLabelPlacement.Left,
                     DRAVOLIOProgressBarLabelPlacement.Right
                    Dim minimumWidthReserve As Single = 48.0F + frameExtra
                    Dim availableWidth As Single = Math.Max(0.0F, owner.Width - minimumWidthReserve - gap)
                    Return Math.Min(labelExtent, availableWidth)
                Case Else
                    Return labelExtent
            End Select
        End Function

        ''' <summary>
        ''' A positive LabelExtent wins for every placement; otherwise the defaults match
        ''' ResolveDefaultLabelExtent.
        ''' </summary>
        Private Function ResolveLabelExtent(placement As DRAVOLIOProgressBarLabelPlacement) As Single
            If _labelExtent > 0.0F Then
                Return _labelExtent
            End If

            Select Case placement
                Case DRAVOLIOProgressBarLabelPlacement.Top,
                     DRAVOLIOProgressBarLabelPlacement.Bottom
                    Return 28.0F
                Case DRAVOLIOProgressBarLabelPlacement.Left,
                     DRAVOLIOProgressBarLabelPlacement.Right
                    Return 110.0F
                Case Else
                    Return 0.0F
            End Select
        End Function
        ''' <summary>
        ''' Both layout-participant queries run the full intrinsic measurement against the current
        ''' SizeIntent and take one field of the result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' The desired size is the recommended size, the minimum comes from the configured label
        ''' gap and extent, and the maximum is unbounded in both axes. The content inset grows with
        ''' the frame reserve, and the touch hit inset comes from the recommended size and the
        ''' context's density.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim recommended As SkiaSharp.SKSize = RecommendedSize
            Dim minimumSize As SkiaSharp.SKSize = ResolveIntrinsicMinimumSize()
            Dim progressFrameExtra As Single = ResolveFrameExtraLogical(_frameMode)
            Return DRAVOLIOSizeResolver.FromMeasured(recommended, minimumSize,
                                                New SkiaSharp.SKSize(Single.PositiveInfinity, Single.PositiveInfinity), intent, resolvedContext,
                                                True,
                                                False,
                                                DRAVOLIOIntrinsicControlSizeMetrics.CreateProgressBarContentInset(progressFrameExtra),
                                                DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset,
                                                DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(recommended, resolvedContext.Density),
                                                False)
        End Function

        ''' <summary>
        ''' Unlike RecommendedSize, this uses the instance's LabelGap and LabelExtent, so a custom
        ''' label extent changes the minimum size but not the desired size.
        ''' </summary>
        Private Function ResolveIntrinsicMinimumSize() As SkiaSharp.SKSize
            Dim placement As DRAVOLIOProgressBarLabelPlacement = ResolveActiveLabelPlacement()
            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveProgressBarMinimumSize(
                ResolveIntrinsicLabelAxis(placement),
                ResolveOutsideGap(placement),
                ResolveLabelExtent(placement),
                ResolveFrameExtraLogical(_frameMode))
        End Function

        ''' <summary>
        ''' A missing measure context becomes an unbounded context with default density and scale 1,
        ''' so measurement still works outside a layout pass.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return New DRAVOLIOSizeContext(New SkiaSharp.SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
            Return context.ToSizeContext()
        End Function
        ''' <summary>
        ''' Shared by the instance property and GetRecommendedSize. Example: Compact with a Left
        ''' label and no frame passes width 180, track 18, the HorizontalSide axis, gap 8, extent
        ''' 110 and frame extra 0.
        ''' </summary>
        Private Shared Function ResolveRecommendedSize(sizeMode As DRAVOLIOProgressBarSize,
                                                       placement As DRAVOLIOProgressBarLabelPlacement,
                                                       frameMode As DRAVOLIOProgressBarFrameMode) As SkiaSharp.SKSize
            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveProgressBarDesiredSize(
                ResolveRecommendedWidth(sizeMode),
                ResolveTrackHeight(sizeMode),
                ResolveIntrinsicLabelAxis(placement),
                ResolveDefaultLabelGap(placement),
                ResolveDefaultLabelExtent(placement),
                ResolveFrameExtraLogical(frameMode))
        End Function

        ''' <summary>
        ''' Top and Bottom stack the label along the height, and Left and Right add it along the
        ''' width; InsideCenter and None add nothing.
        ''' </summary>
        Private Shared Function ResolveIntrinsicLabelAxis(placement As DRAVOLIOProgressBarLabelPlacement) As DRAVOLIOIntrinsicControlSizeMetrics.DRAVOLIOProgressBarIntrinsicLabelAxis
            Select Case NormalizeLabelPlacement(placement)
                Case DRAVOLIOProgressBarLabelPlacement.Top,
                     DRAVOLIOProgressBarLabelPlacement.Bottom
                    Return DRAVOLIOIntrinsicControlSizeMetrics.DRAVOLIOProgressBarIntrinsicLabelAxis.VerticalBlock
                Case DRAVOLIOProgressBarLabelPlacement.Left,
                     DRAVOLIOProgressBarLabelPlacement.Right
                    Return DRAVOLIOIntrinsicControlSizeMetrics.DRAVOLIOProgressBarIntrinsicLabelAxis.HorizontalSide
                Case Else
                    Return DRAVOLIOIntrinsicControlSizeMetrics.DRAVOLIOProgressBarIntrinsicLabelAxis.None
            End Select
        End Function

        Private Shared Function ResolveDefaultLabelGap(placement As DRAVOLIOProgressBarLabelPlacement) As Single
            Select Case NormalizeLabelPlacement(placement)
                Case DRAVOLIOProgressBarLabelPlacement.Top,
                     DRAVOLIOProgressBarLabelPlacement.Bottom,
                     DRAVOLIOProgressBarLabelPlacement.Left,
                     DRAVOLIOProgressBarLabelPlacement.Right
                    Return 8.0F
                Case Else
                    Return 0.0F
            End Select
        End Function

        Private Shared Function ResolveDefaultLabelExtent(placement As DRAVOLIOProgressBarLabelPlacement) As Single
            Select Case NormalizeLabelPlacement(placement)
                Case DRAVOLIOProgressBarLabelPlacement.Top,
                     DRAVOLIOProgressBarLabelPlacement.Bottom
                    Return 28.0F
                Case DRAVOLIOProgressBarLabelPlacement.Left,
                     DRAVOLIOProgressBarLabelPlacement.Right
                    Return 110.0F
                Case Else
                    Return 0.0F
            End Select
        End Function
        ''' <summary>
        ''' Width and track height per size mode. Any mode other than Compact, Large or Jumbo after
        ''' normalization gets the Default 300 by 30.
        ''' </summary>
        Private Shared Function ResolveRecommendedWidth(sizeMode As DRAVOLIOProgressBarSize) As Single
            Select Case NormalizeSizeMode(sizeMode)
                Case DRAVOLIOProgressBarSize.Compact
                    Return 180.0F
                Case DRAVOLIOProgressBarSize.Large
                    Return 320.00003F
                Case DRAVOLIOProgressBarSize.Jumbo
                    Return 420.0F
                Case Else
                    Return 300.0F
            End Select
        End Function

        Private Shared Function ResolveTrackHeight(sizeMode As DRAVOLIOProgressBarSize) As Single
            Select Case NormalizeSizeMode(sizeMode)
                Case DRAVOLIOProgressBarSize.Compact
                    Return 18.0F
                Case DRAVOLIOProgressBarSize.Large
                    Return 34.0F
                Case DRAVOLIOProgressBarSize.Jumbo
                    Return 44.0F
                Case Else
                    Return 30.0F
            End Select
        End Function

        Private Shared Function NormalizeFrameMode(value As DRAVOLIOProgressBarFrameMode) As DRAVOLIOProgressBarFrameMode
            Return DRAVOLIOProgressBarValuePolicy.NormalizeFrameMode(value)
        End Function

        Private Shared Function NormalizeContainerMaterialKey(value As String) As String
            Return DRAVOLIOProgressBarValuePolicy.NormalizeContainerMaterialKey(value)
        End Function

        Private Shared Function NormalizeSurfaceStrength(value As DRAVOLIOSurfaceStrength) As DRAVOLIOSurfaceStrength
            Return DRAVOLIOProgressBarValuePolicy.NormalizeSurfaceStrength(value)
        End Function

        ''' <summary>
        ''' Jumbo has no size-intent counterpart, so it can only be reached by setting SizeMode
        ''' directly.
        ''' </summary>
        Private Shared Function MapSizeIntentToProgressBarSize(intent As DRAVOLIOSize) As DRAVOLIOProgressBarSize
            Select Case DRAVOLIOSize.Normalize(intent).Kind
                Case DRAVOLIOSizeIntentKind.Compact
                    Return DRAVOLIOProgressBarSize.Compact
                Case DRAVOLIOSizeIntentKind.Large
                    Return DRAVOLIOProgressBarSize.Large
                Case Else
                    Return DRAVOLIOProgressBarSize.Default
            End Select
        End Function

        Private Shared Function NormalizeSizeMode(value As DRAVOLIOProgressBarSize) As DRAVOLIOProgressBarSize
            Return DRAVOLIOProgressBarValuePolicy.NormalizeSizeMode(value)
        End Function

        Private Shared Function NormalizeLabelPlacement(value As DRAVOLIOProgressBarLabelPlacement) As DRAVOLIOProgressBarLabelPlacement
            Return DRAVOLIOProgressBarValuePolicy.NormalizeLabelPlacement(value)
        End Function
        ''' <summary>
        ''' Render reads this. While an override is active it returns the animated value,
        ''' re-normalized against the current range; otherwise it returns the semantic value.
        ''' </summary>
        Private Function ResolveRenderValue() As Double
            If _hasVisualValueOverride Then
                Return DRAVOLIOProgressBarValuePolicy.NormalizeValue(_visualValue, _minimum, _maximum)
            End If

            Return _value
        End Function

        ''' <summary>
        ''' Both ends are normalized first, and if they coincide the visual value is synced at once
        ''' with nothing to animate. Otherwise any running animation is dropped without syncing. The
        ''' new run starts from the previous semantic value, not from where the old run had reached.
        ''' </summary>
        Private Sub StartValueMotion(fromValue As Double, toValue As Double)
            fromValue = DRAVOLIOProgressBarValuePolicy.NormalizeValue(fromValue, _minimum, _maximum)
            toValue = DRAVOLIOProgressBarValuePolicy.NormalizeValue(toValue, _minimum, _maximum)
            If NearlyEqual(fromValue, toValue) Then
                StopValueMotion(syncToSemanticValue:=True)
                Return
            End If

            StopValueMotion(syncToSemanticValue:=False)
            _visualValue = fromValue
            _hasVisualValueOverride = True

            ' The span is the range width floored at 0.0001, so a zero-width range cannot give a
            ' zero distance scale. For a range of 0 to 100 the span is 100, and a move from 20 to
            ' 70 covers half of it.
            Dim span As Single = CSng(Math.Max(0.0001R, Math.Abs(_maximum - _minimum)))
            Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateDistanceScaledTransitionPlan(
                DRAVOLIOMotionTokenId.ValueChange,
                CSng(fromValue),
                CSng(toValue),
                span)
            ' The runner drives redraws, per-frame value updates and completion through the
            ' callbacks below. It is kept in _valueMotionRunner so StopValueMotion can dispose it.
            _valueMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "DRAVOLIOProgressBar.ValueChange",
                plan,
                AddressOf InvalidateVisual,
                AddressOf ApplyValueMotionFrame,
                AddressOf CompleteValueMotionFrame,
                Nothing)
            _valueMotionRunner.Start()
            InvalidateVisual()
        End Sub
        ''' <summary>
        ''' Frame values are re-normalized against the current range, which may have changed since
        ''' the plan was built.
        ''' </summary>
        Private Sub ApplyValueMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return

            _visualValue = DRAVOLIOProgressBarValuePolicy.NormalizeValue(frame.Value, _minimum, _maximum)
            _hasVisualValueOverride = True
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Completion syncs back to the semantic value, so the final drawn value equals Value
        ''' exactly rather than the last interpolated frame.
        ''' </summary>
        Private Sub CompleteValueMotionFrame(frame As DRAVOLIOMotionFrame)
            StopValueMotion(syncToSemanticValue:=True)
            InvalidateVisual()
        End Sub
        ''' <summary>
        ''' With syncing off, the visual override stays active; StartValueMotion relies on this to
        ''' replace the runner before it sets the new starting value.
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

        ''' <summary>
        ''' Draws only the progress slot; the label is a registered child and is not drawn here.
        ''' Slots 0.5 logical units or thinner on either axis are skipped. Logical units are
        ''' multiplied by the scale from PixelSnap.SafeDpi, so slot (0,36,300,66) at 1.5 becomes
        ''' (0,54,450,99). The renderer receives the slot, not the inset track, together with the
        ''' frame settings.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SkiaSharp.SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SkiaSharp.SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return

            Dim progressSlotLogical As SkiaSharp.SKRect = ResolveProgressSlotBoundsLogical(BoundsLogical)
            If progressSlotLogical.Width <= 0.5F OrElse progressSlotLogical.Height <= 0.5F Then
                Return
            End If

            Dim scale As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim progressSlotPx As New SkiaSharp.SKRect(
                progressSlotLogical.Left * scale,
                progressSlotLogical.Top * scale,
                progressSlotLogical.Right * scale,
                progressSlotLogical.Bottom * scale)
            _renderer.Draw(canvas, ctx, progressSlotPx, _minimum, _maximum, ResolveRenderValue(), _visualState,
                           _frameMode, _containerSurfaceMaterialKey, _containerBorderStrength, _containerSurfaceStrength, _contract)
        End Sub
        ''' <summary>
        ''' Keeps the label strip in step with bounds set by the base class or a parent layout, not
        ''' only with bounds set through SetBounds.
        ''' </summary>
        Protected Overrides Sub OnBoundsChanged()
            MyBase.OnBoundsChanged()
            ArrangeLabel()
        End Sub

        ''' <summary>
        ''' The bar is display-only: it takes no keyboard or pointer focus and is left out of
        ''' pointer routing.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        Protected Overrides Function ExcludeFromPointerRouting() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Returns early when the normalized endpoint is nearly unchanged. Otherwise the range is
        ''' re-normalized and any animation is cancelled with syncing, so the drawn value matches
        ''' the re-normalized Value at once. ValueChanged fires only if the value had to move.
        ''' </summary>
        Public Property Minimum As Double
            Get
                Return _minimum
            End Get
            Set(value As Double)
                Dim normalizedMinimum As Double = NormalizeRangeEndpoint(value, 0.0R)
                If NearlyEqual(_minimum, normalizedMinimum) Then Return

                _minimum = normalizedMinimum
                Dim valueChangedDueToRange As Boolean = NormalizeRange()
                StopValueMotion(syncToSemanticValue:=True)
                If valueChangedDueToRange Then
                    RaiseEvent ValueChanged(Me, EventArgs.Empty)
                End If

                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Same sequence as Minimum, with 100 as the fallback endpoint.
        ''' </summary>
        Public Property Maximum As Double
            Get
                Return _maximum
            End Get
            Set(value As Double)
                Dim normalizedMaximum As Double = NormalizeRangeEndpoint(value, 100.0R)
                If NearlyEqual(_maximum, normalizedMaximum) Then Return

                _maximum = normalizedMaximum
                Dim valueChangedDueToRange As Boolean = NormalizeRange()
                StopValueMotion(syncToSemanticValue:=True)
                If valueChangedDueToRange Then
                    RaiseEvent ValueChanged(Me, EventArgs.Empty)
                End If

                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' A change smaller than 1e-7 after normalization is ignored and raises no event. Otherwise
        ''' the new value is stored before the animation starts, and ValueChanged fires while the
        ''' bar is still drawn at the old position. Example with range 0 to 100: setting 70 from 20
        ''' makes Value read 70 at once, while the render value starts at 20.
        ''' </summary>
        Public Property Value As Double
            Get
                Return _value
            End Get
            Set(value As Double)
                Dim normalizedValue As Double = DRAVOLIOProgressBarValuePolicy.NormalizeValue(value, _minimum, _maximum)
                If Math.Abs(_value - normalizedValue) < 0.0000001R Then Return

                Dim previousValue As Double = _value
                _value = normalizedValue
                StartValueMotion(previousValue, _value)
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' The state feeds only Render, not layout, so a change just invalidates.
        ''' </summary>
        Public Property VisualState As DRAVOLIOProgressBarState
            Get
                Return _visualState
            End Get
            Set(value As DRAVOLIOProgressBarState)
                Dim normalizedState As DRAVOLIOProgressBarState = DRAVOLIOProgressBarValuePolicy.NormalizeVisualState(value)
                If _visualState <> normalizedState Then
                    _visualState = normalizedState
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Swapping labels detaches the old label's TextChanged handler and unregisters it as a
        ''' child before the new label is registered and subscribed, so only one label is wired at a
        ''' time. Assigning the same instance again does nothing.
        ''' </summary>
        Public Property Label As DRAVOLIOLabel
            Get
                Return _label
            End Get
            Set(value As DRAVOLIOLabel)
                If ReferenceEquals(_label, value) Then Return

                If _label IsNot Nothing Then
                    RemoveHandler _label.TextChanged, AddressOf OnLabelContentChanged
                    UnregisterChild(_label)
                End If

                _label = value

                If _label IsNot Nothing Then
                    RegisterChild(_label)
                    AddHandler _label.TextChanged, AddressOf OnLabelContentChanged
                End If

                ArrangeLabel()
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Placement reshapes both the label strip and the slot, so a change re-arranges the label.
        ''' </summary>
        Public Property LabelPlacement As DRAVOLIOProgressBarLabelPlacement
            Get
                Return _labelPlacement
            End Get
            Set(value As DRAVOLIOProgressBarLabelPlacement)
                Dim normalizedPlacement As DRAVOLIOProgressBarLabelPlacement = NormalizeLabelPlacement(value)
                If _labelPlacement <> normalizedPlacement Then
                    _labelPlacement = normalizedPlacement
                    ArrangeLabel()
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Stored after non-negative normalization and compared with the policy's tolerance, so a
        ''' tiny change skips re-layout.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property LabelGap As Single
            Get
                Return _labelGap
            End Get
            Set(value As Single)
                Dim normalizedGap As Single = SafeNonNegative(value)
                If Not NearlyEqual(_labelGap, normalizedGap) Then
                    _labelGap = normalizedGap
                    ArrangeLabel()
                    InvalidateVisual()
                End If
            End Set
        End Property

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property LabelExtent As Single
            Get
                Return _labelExtent
            End Get
            Set(value As Single)
                Dim normalizedExtent As Single = SafeNonNegative(value)
                If Not NearlyEqual(_labelExtent, normalizedExtent) Then
                    _labelExtent = normalizedExtent
                    ArrangeLabel()
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property AutoArrangeLabelAlignment As Boolean
            Get
                Return _autoArrangeLabelAlignment
            End Get
            Set(value As Boolean)
                If _autoArrangeLabelAlignment = value Then Return

                _autoArrangeLabelAlignment = value
                ArrangeLabel()
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' A mode change only redraws. The bounds stay as they are until ApplyRecommendedSize or a
        ''' layout pass applies the new recommended size.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property SizeMode As DRAVOLIOProgressBarSize
            Get
                Return _sizeMode
            End Get
            Set(value As DRAVOLIOProgressBarSize)
                Dim normalizedSize As DRAVOLIOProgressBarSize = NormalizeSizeMode(value)
                If _sizeMode <> normalizedSize Then
                    _sizeMode = normalizedSize
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Frame mode changes the label extent limits and the track inset, so the label is
        ''' re-arranged as well.
        ''' </summary>
        Public Property FrameMode As DRAVOLIOProgressBarFrameMode
            Get
                Return _frameMode
            End Get
            Set(value As DRAVOLIOProgressBarFrameMode)
                Dim normalizedFrameMode As DRAVOLIOProgressBarFrameMode = NormalizeFrameMode(value)
                If _frameMode <> normalizedFrameMode Then
                    _frameMode = normalizedFrameMode
                    ArrangeLabel()
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' The comparison ignores case, so a key that differs only in letter case is not stored and
        ''' causes no redraw.
        ''' </summary>
        Public Property ContainerSurfaceMaterialKey As String
            Get
                Return _containerSurfaceMaterialKey
            End Get
            Set(value As String)
                Dim normalizedKey As String = NormalizeContainerMaterialKey(value)
                If Not String.Equals(_containerSurfaceMaterialKey, normalizedKey, StringComparison.OrdinalIgnoreCase) Then
                    _containerSurfaceMaterialKey = normalizedKey
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Both strength setters normalize through the policy and redraw only on a real change.
        ''' </summary>
        Public Property ContainerBorderStrength As DRAVOLIOSurfaceStrength
            Get
                Return _containerBorderStrength
            End Get
            Set(value As DRAVOLIOSurfaceStrength)
                Dim normalizedStrength As DRAVOLIOSurfaceStrength = NormalizeSurfaceStrength(value)
                If _containerBorderStrength <> normalizedStrength Then
                    _containerBorderStrength = normalizedStrength
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property ContainerSurfaceStrength As DRAVOLIOSurfaceStrength
            Get
                Return _containerSurfaceStrength
            End Get
            Set(value As DRAVOLIOSurfaceStrength)
                Dim normalizedStrength As DRAVOLIOSurfaceStrength = NormalizeSurfaceStrength(value)
                If _containerSurfaceStrength <> normalizedStrength Then
                    _containerSurfaceStrength = normalizedStrength
                    InvalidateVisual()
                End If
            End Set
        End Property

    End Class

End Namespace
