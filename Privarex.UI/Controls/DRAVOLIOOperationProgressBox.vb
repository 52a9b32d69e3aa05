' Builds a display-only progress panel that stacks a title label, a progress bar with a centered
' percentage label, and a status label, together with the shared value-normalization helpers and
' small immutable records it relies on. Each public setter normalizes its input through the policy
' class, stores it, and mirrors range, value and state into the inner bar through SyncProgressBar.
' ValueChanged is raised only when the stored value actually moved, and every change ends in
' InvalidateVisual. Layout flows from the owner bounds through BuildLayoutPlan into per-child
' bounds, while the container surface itself is painted by a dedicated renderer using two
' contracts resolved once per type.
Imports SkiaSharp
Imports Privarex.UI.Composition
Imports Privarex.UI.Layout
Imports Privarex.UI.Values
Imports Privarex.UI.Theming
Imports Privarex.UI.Rendering
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components
Imports Privarex.UI.Controls

Namespace Controls

    ''' <summary>
    ''' Composite control that owns three child labels and one inner bar; the percent label is not
    ''' registered as a child here but is attached to the bar as its Label, so the bar positions it.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOOperationProgressBox
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once in the shared initializer, so every instance hands the same contract
        ''' object to the renderer in Render.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOOperationProgressBox))

        ''' <summary>
        ''' Contract of the standalone progress bar type, passed alongside this control's own
        ''' contract so the renderer can draw with both.
        ''' </summary>
        Private Shared ReadOnly _progressContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOProgressBar))

        ''' <summary>
        ''' Created with the instance and released in Dispose together with the child controls.
        ''' </summary>
        Private ReadOnly _renderer As New DRAVOLIOOperationProgressBoxRenderer()

        ''' <summary>
        ''' Mirror of _titleText; the setter pushes each accepted change into this label.
        ''' </summary>
        Private ReadOnly _titleLabel As DRAVOLIOLabel
        Private ReadOnly _statusLabel As DRAVOLIOLabel
        Private ReadOnly _progressBar As DRAVOLIOProgressBar
        ''' <summary>
        ''' Shown centered inside the bar; its text is always recomputed from the current range and
        ''' value by UpdatePercentText.
        ''' </summary>
        Private ReadOnly _percentLabel As DRAVOLIOLabel

        ''' <summary>
        ''' The initial text is passed straight into CreateTitleLabel in the constructor, so the
        ''' label and this field start out in agreement.
        ''' </summary>
        Private _titleText As String = "Processing..."
        Private _statusText As String = "Please wait..."
        ''' <summary>
        ''' Defaults 0, 100 and 0 match the values CreateInnerProgressBar gives the inner bar, so
        ''' the constructor can skip SyncProgressBar.
        ''' </summary>
        Private _minimum As Double = 0
        Private _maximum As Double = 100
        Private _value As Double = 0
        Private _visualState As DRAVOLIOProgressBarState = DRAVOLIOProgressBarState.Normal
        ''' <summary>
        ''' Same literal that NormalizeContainerMaterialKey returns for null or blank input, so the
        ''' default and the fallback are identical.
        ''' </summary>
        Private _containerSurfaceMaterialKey As String = "surface.material.platform-default"
        Private _containerBorderStrength As DRAVOLIOSurfaceStrength = DRAVOLIOSurfaceStrength.ThemeDefault
        Private _containerSurfaceStrength As DRAVOLIOSurfaceStrength = DRAVOLIOSurfaceStrength.ThemeDefault

        ''' <summary>
        ''' Raised only when the stored value changes, whether it was set directly or clamped after
        ''' a range change; changes to text, state or styling never raise it.
        ''' </summary>
        Public Event ValueChanged As EventHandler

        ''' <summary>
        ''' Labels must exist before the bar because the percent label is handed to the bar when the
        ''' bar is created.
        ''' </summary>
        Public Sub New()
            _titleLabel = CreateTitleLabel(_titleText)
            _statusLabel = CreateStatusLabel(_statusText)
            _percentLabel = CreatePercentLabel()
            _progressBar = CreateInnerProgressBar(_percentLabel)

            ' Registration order is title, bar, status, which is also their top-to-bottom order in
            ' the layout plan.
            RegisterChild(_titleLabel)
            RegisterChild(_progressBar)
            RegisterChild(_statusLabel)

            ' Writes "0%" for the default range 0–100 with value 0, so the label has text before
            ' any value is set.
            UpdatePercentText()
            ' Runs against whatever BoundsLogical holds at construction; the children are placed
            ' again whenever bounds change through OnBoundsChanged or the With* sizing helpers.
            ArrangeChildren()
        End Sub

        ''' <summary>
        ''' Goes through the property setter, so the title is normalized and an unchanged result
        ''' returns early without re-laying out.
        ''' </summary>
        Public Sub New(titleText As String)
            Me.New()
            Me.TitleText = titleText
        End Sub

        Public Sub New(titleText As String, statusText As String)
            Me.New(titleText)
            Me.StatusText = statusText
        End Sub

        ''' <summary>
        ''' A null argument keeps the default text; any other string, including an empty one, is
        ''' handed to the setter and its normalization.
        ''' </summary>
        Public Shared Function Create(Optional titleText As String = Nothing, Optional statusText As String = Nothing) As DRAVOLIOOperationProgressBox
            Dim box As New DRAVOLIOOperationProgressBox()
            If titleText IsNot Nothing Then box.TitleText = titleText
            If statusText IsNot Nothing Then box.StatusText = statusText
            Return box
        End Function

        ''' <summary>
        ''' Factory with default texts whose size comes from the design tokens rather than from
        ''' measurement.
        ''' </summary>
        Friend Shared Function [Default]() As DRAVOLIOOperationProgressBox
            Return Create().WithRecommendedSize()
        End Function

        Public Property TitleText As String
            Get
                Return _titleText
            End Get
            Set(value As String)
                ' Compared after normalization, so two inputs that normalize to the same text do
                ' not trigger layout or invalidation.
                Dim normalized As String = DRAVOLIOOperationProgressBoxPolicy.NormalizeTitleText(value)
                If String.Equals(_titleText, normalized, StringComparison.Ordinal) Then Return
                _titleText = normalized
                _titleLabel.Text = _titleText
                ArrangeChildren()
                InvalidateVisual()
            End Set
        End Property

        Public Property StatusText As String
            Get
                Return _statusText
            End Get
            Set(value As String)
                ' Same pattern as TitleText: normalize, skip if ordinally equal, then update the
                ' label, re-arrange and repaint.
                Dim normalized As String = DRAVOLIOOperationProgressBoxPolicy.NormalizeStatusText(value)
                If String.Equals(_statusText, normalized, StringComparison.Ordinal) Then Return
                _statusText = normalized
                _statusLabel.Text = _statusText
                ArrangeChildren()
                InvalidateVisual()
            End Set
        End Property

        Public Property Minimum As Double
            Get
                Return _minimum
            End Get
            Set(value As Double)
                ' NaN or infinity becomes 0; any finite value is kept as given, even one larger
                ' than the current maximum.
                Dim normalized As Double = NormalizeRangeEndpoint(value, 0)
                If NearlyEqual(_minimum, normalized) Then Return
                _minimum = normalized
                ' Handles reversed endpoints by swapping. For example, with range 0–100 and value
                ' 50, setting Minimum to 150 swaps to 100–150 and clamps value to 100, so the
                ' getter then returns 100 rather than 150 and ValueChanged fires.
                Dim valueChanged As Boolean = NormalizeRange()
                SyncProgressBar()
                ' Raised after SyncProgressBar so handlers already see the inner bar and percent
                ' text updated.
                If valueChanged Then RaiseEvent ValueChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End Set
        End Property

        Public Property Maximum As Double
            Get
                Return _maximum
            End Get
            Set(value As Double)
                ' NaN or infinity falls back to 100; a finite value below the minimum is accepted
                ' here and swapped by NormalizeRange.
                Dim normalized As Double = NormalizeRangeEndpoint(value, 100)
                If NearlyEqual(_maximum, normalized) Then Return
                _maximum = normalized
                Dim valueChanged As Boolean = NormalizeRange()
                SyncProgressBar()
                If valueChanged Then RaiseEvent ValueChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End Set
        End Property

        Public Property Value As Double
            Get
                Return _value
            End Get
            Set(value As Double)
                ' Clamps into the current range and maps NaN or infinity to the minimum, so the
                ' stored value always lies between _minimum and _maximum.
                Dim normalized As Double = DRAVOLIOProgressBarValuePolicy.NormalizeValue(value, _minimum, _maximum)
                ' Uses the same 1e-7 tolerance as NearlyEqual, so tiny float drift neither
                ' rewrites the value nor raises ValueChanged.
                If Math.Abs(_value - normalized) < 0.0000001 Then Return
                _value = normalized
                SyncProgressBar()
                ' Unlike the range setters, this raises unconditionally, because reaching this
                ' line already means the value changed.
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End Set
        End Property

        Public Property VisualState As DRAVOLIOProgressBarState
            Get
                Return _visualState
            End Get
            Set(value As DRAVOLIOProgressBarState)
                ' Any enum value other than the four named states is turned into Normal before
                ' comparing.
                Dim normalized As DRAVOLIOProgressBarState = DRAVOLIOProgressBarValuePolicy.NormalizeVisualState(value)
                If _visualState = normalized Then Return
                _visualState = normalized
                _progressBar.VisualState = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property ContainerSurfaceMaterialKey As String
            Get
                Return _containerSurfaceMaterialKey
            End Get
            Set(value As String)
                Dim normalized As String = NormalizeMaterialKey(value)
                ' The comparison ignores case, so a new key that differs only in letter case
                ' leaves the stored key unchanged.
                If String.Equals(_containerSurfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then Return
                _containerSurfaceMaterialKey = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property ContainerBorderStrength As DRAVOLIOSurfaceStrength
            Get
                Return _containerBorderStrength
            End Get
            Set(value As DRAVOLIOSurfaceStrength)
                ' Undefined enum values become ThemeDefault, so only ThemeDefault and
                ' Level1–Level6 are ever stored.
                Dim normalized As DRAVOLIOSurfaceStrength = NormalizeSurfaceStrength(value)
                If _containerBorderStrength = normalized Then Return
                _containerBorderStrength = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property ContainerSurfaceStrength As DRAVOLIOSurfaceStrength
            Get
                Return _containerSurfaceStrength
            End Get
            Set(value As DRAVOLIOSurfaceStrength)
                Dim normalized As DRAVOLIOSurfaceStrength = NormalizeSurfaceStrength(value)
                If _containerSurfaceStrength = normalized Then Return
                _containerSurfaceStrength = normalized
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Value's position in the range as 0–1, recomputed on every read; an empty range (minimum
        ''' equal to maximum) yields 0.
        ''' </summary>
        Public ReadOnly Property ProgressFraction As Single
            Get
                Return ResolveProgressFraction(_minimum, _maximum, _value)
            End Get
        End Property

        ''' <summary>
        ''' Recommended total outer size.
        ''' </summary>
        Public ReadOnly Property RecommendedSize As SKSize
            Get
                ' Fixed token size that does not depend on texts or the current bounds; the sizing
                ' helpers below read it.
                Return OperationProgressBoxTokens.DefaultSize
            End Get
        End Property

        ''' <summary>
        ''' Sets both endpoints before normalizing, so a reversed pair such as (100, 0) ends up as
        ''' 0–100 in one step. There is no early return, so the bar is synced and the control
        ''' invalidated even when nothing changed.
        ''' </summary>
        Public Sub SetRange(min As Double, max As Double)
            _minimum = NormalizeRangeEndpoint(min, 0)
            _maximum = NormalizeRangeEndpoint(max, 100)
            Dim valueChanged As Boolean = NormalizeRange()
            SyncProgressBar()
            If valueChanged Then RaiseEvent ValueChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Percent is clamped to 0–100 before mapping, so SetPercent(150) behaves like Complete().
        ''' </summary>
        Public Sub SetPercent(percent As Double)
            Value = DRAVOLIOProgressBarValuePolicy.ResolveValueFromPercent(_minimum, _maximum, percent)
        End Sub

        ''' <summary>
        ''' Goes through the Value setter, so stepping past the maximum clamps there and later
        ''' increments stop raising ValueChanged. A negative step moves backwards.
        ''' </summary>
        Public Sub Increment(Optional stepValue As Double = 1.0)
            Value = Value + stepValue
        End Sub

        ''' <summary>
        ''' Assigning the minimum raises ValueChanged only if the value was elsewhere.
        ''' </summary>
        Public Sub Reset()
            Value = _minimum
        End Sub

        Public Sub Complete()
            Value = _maximum
        End Sub

        ''' <summary>
        ''' Stores the rectangle as given and places the children at once, without waiting for
        ''' OnBoundsChanged.
        ''' </summary>
        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOOperationProgressBox
            SetLocalLayoutBoundsInternal(bounds)
            ArrangeChildren()
            Return Me
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOOperationProgressBox
            ' Negative width or height is treated as 0, so the rectangle never ends left of or
            ' above its origin.
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
            ArrangeChildren()
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function WithRecommendedSize(Optional widthOverride As Single = 0) As DRAVOLIOOperationProgressBox
            Dim recommended As SKSize = RecommendedSize
            Dim width As Single = If(widthOverride > 0, widthOverride, recommended.Width)
            SetLocalLayoutBoundsInternal(New SKRect(BoundsLogical.Left, BoundsLogical.Top, BoundsLogical.Left + Math.Max(260.0F, width), BoundsLogical.Top + recommended.Height))
            ArrangeChildren()
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function WithRecommendedBounds(x As Single, y As Single, Optional widthOverride As Single = 0) As DRAVOLIOOperationProgressBox
            Dim recommended As SKSize = RecommendedSize
            Dim width As Single = If(widthOverride > 0, widthOverride, recommended.Width)
            Return WithBounds(x, y, Math.Max(260.0F, width), recommended.Height)
        End Function

        ''' <summary>
        ''' The fluent helpers below each forward to a property or method and return this instance
        ''' for chaining.
        ''' </summary>
        Public Function WithTitle(text As String) As DRAVOLIOOperationProgressBox
            TitleText = text
            Return Me
        End Function

        Public Function WithStatus(text As String) As DRAVOLIOOperationProgressBox
            StatusText = text
            Return Me
        End Function

        Public Function WithRange(min As Double, max As Double) As DRAVOLIOOperationProgressBox
            SetRange(min, max)
            Return Me
        End Function

        Public Function WithValue(value As Double) As DRAVOLIOOperationProgressBox
            Me.Value = value
            Return Me
        End Function

        Public Function WithPercent(percent As Double) As DRAVOLIOOperationProgressBox
            SetPercent(percent)
            Return Me
        End Function

        Public Function WithState(state As DRAVOLIOProgressBarState) As DRAVOLIOOperationProgressBox
            VisualState = state
            Return Me
        End Function

        Public Function WithContainerSurfaceMaterial(materialKey As String) As DRAVOLIOOperationProgressBox
            ContainerSurfaceMaterialKey = materialKey
            Return Me
        End Function

        Public Function WithContainerStrengths(border As DRAVOLIOSurfaceStrength, surface As DRAVOLIOSurfaceStrength) As DRAVOLIOOperationProgressBox
            ContainerBorderStrength = border
            ContainerSurfaceStrength = surface
            Return Me
        End Function

        ''' <summary>
        ''' Shortcuts for WithState with each of the four supported visual states.
        ''' </summary>
        Public Function Normal() As DRAVOLIOOperationProgressBox
            Return WithState(DRAVOLIOProgressBarState.Normal)
        End Function

        Public Function Success() As DRAVOLIOOperationProgressBox
            Return WithState(DRAVOLIOProgressBarState.Success)
        End Function

        Public Function Warning() As DRAVOLIOOperationProgressBox
            Return WithState(DRAVOLIOProgressBarState.Warning)
        End Function

        Public Function Danger() As DRAVOLIOOperationProgressBox
            Return WithState(DRAVOLIOProgressBarState.Danger)
        End Function

        ''' <summary>
        ''' Forwards the size intent to the base class; MeasureIntrinsicSize later receives it as
        ''' SizeIntent.
        ''' </summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOOperationProgressBox
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Single-line, non-wrapping subtitle at weight 600; the text is normalized with the same
        ''' rule as the TitleText setter.
        ''' </summary>
        Private Shared Function CreateTitleLabel(text As String) As DRAVOLIOLabel
            Return New DRAVOLIOLabel(DRAVOLIOOperationProgressBoxPolicy.NormalizeTitleText(text)) With {
                .LabelVariant = DRAVOLIOLabelVariant.Subtitle,
                .TextRole = DRAVOLIOLabelTextRole.Primary,
                .HorizontalAlignment = DRAVOLIOHorizontalAlignment.Left,
                .VerticalAlignment = DRAVOLIOVerticalAlignment.Center,
                .MultiLine = False,
                .WordWrap = False,
                .FontWeight = 600
            }
        End Function

        ''' <summary>
        ''' Muted caption for the status line, also single-line and non-wrapping.
        ''' </summary>
        Private Shared Function CreateStatusLabel(text As String) As DRAVOLIOLabel
            Return New DRAVOLIOLabel(DRAVOLIOOperationProgressBoxPolicy.NormalizeStatusText(text)) With {
                .LabelVariant = DRAVOLIOLabelVariant.Caption,
                .TextRole = DRAVOLIOLabelTextRole.Muted,
                .HorizontalAlignment = DRAVOLIOHorizontalAlignment.Left,
                .VerticalAlignment = DRAVOLIOVerticalAlignment.Center,
                .MultiLine = False,
                .WordWrap = False
            }
        End Function

        ''' <summary>
        ''' Created without text; UpdatePercentText fills it in before the control is first laid
        ''' out.
        ''' </summary>
        Private Shared Function CreatePercentLabel() As DRAVOLIOLabel
            Return New DRAVOLIOLabel With {
                .LabelVariant = DRAVOLIOLabelVariant.Caption,
                .TextRole = DRAVOLIOLabelTextRole.Primary,
                .HorizontalAlignment = DRAVOLIOHorizontalAlignment.Center,
                .VerticalAlignment = DRAVOLIOVerticalAlignment.Center,
                .MultiLine = False,
                .WordWrap = False,
                .FontWeight = 600
            }
        End Function

        ''' <summary>
        ''' The frame mode is None, so the bar draws no frame of its own inside this container.
        ''' AutoArrangeLabelAlignment lets the bar align the inside-center percent label.
        ''' </summary>
        Private Shared Function CreateInnerProgressBar(percentLabel As DRAVOLIOLabel) As DRAVOLIOProgressBar
            Return New DRAVOLIOProgressBar() With {
                .Minimum = 0,
                .Maximum = 100,
                .Value = 0,
                .VisualState = DRAVOLIOProgressBarState.Normal,
                .Label = percentLabel,
                .LabelPlacement = DRAVOLIOProgressBarLabelPlacement.InsideCenter,
                .AutoArrangeLabelAlignment = True,
                .FrameMode = DRAVOLIOProgressBarFrameMode.None
            }
        End Function

        ''' <summary>
        ''' Pushes the whole range, value and state to the inner bar, then refreshes the percent
        ''' text; every range or value change ends here.
        ''' </summary>
        Private Sub SyncProgressBar()
            _progressBar.SetRange(_minimum, _maximum)
            _progressBar.Value = _value
            _progressBar.VisualState = _visualState
            UpdatePercentText()
        End Sub

        ''' <summary>
        ''' Rounds the fraction to a whole percent: range 0–8 with value 1 gives 0.125, so 12.5
        ''' rounds away from zero to "13%".
        ''' </summary>
        Private Sub UpdatePercentText()
            _percentLabel.Text = DRAVOLIOOperationProgressBoxPolicy.ResolvePercentText(_minimum, _maximum, _value)
        End Sub

        ''' <summary>
        ''' Re-applies endpoint fallback, swap and clamp to the stored fields, and returns True only
        ''' when the value moved by at least 1e-7. That flag is what decides whether the callers
        ''' raise ValueChanged.
        ''' </summary>
        Private Function NormalizeRange() As Boolean
            Dim previous As Double = _value
            ' Snapshot of the normalized triple; all three fields are overwritten from it, so
            ' minimum and maximum may be swapped on return.
            Dim normalized As DRAVOLIOProgressBarRangeSnapshot = DRAVOLIOProgressBarValuePolicy.NormalizeRange(_minimum, _maximum, _value)
            _minimum = normalized.Minimum
            _maximum = normalized.Maximum
            _value = normalized.Value
            Return Not NearlyEqual(previous, _value)
        End Function

        ''' <summary>
        ''' The private wrappers below forward to DRAVOLIOProgressBarValuePolicy so this control and
        ''' the policy share one set of rules.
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

        Private Shared Function NearlyEqual(a As Double, b As Double) As Boolean
            Return DRAVOLIOProgressBarValuePolicy.NearlyEqual(a, b)
        End Function

        Private Shared Function NormalizeMaterialKey(value As String) As String
            Return DRAVOLIOProgressBarValuePolicy.NormalizeContainerMaterialKey(value)
        End Function

        Private Shared Function NormalizeSurfaceStrength(value As DRAVOLIOSurfaceStrength) As DRAVOLIOSurfaceStrength
            Return DRAVOLIOProgressBarValuePolicy.NormalizeSurfaceStrength(value)
        End Function

        Friend Function CreateOperationProgressBoxReadinessManifest() As DRAVOLIOOperationProgressBoxReadinessManifest
            Return DRAVOLIOOperationProgressBoxReadinessManifest.CreateCurrent()
        End Function

        ''' <summary>
        ''' Only managed cleanup runs when disposing is True; the base class is always called last.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                ' Detaches the percent label from the bar before either is disposed, so the bar no
                ' longer points at the label during the disposal that follows.
                _progressBar.Label = Nothing
                _titleLabel.Dispose()
                _statusLabel.Dispose()
                _percentLabel.Dispose()
                _progressBar.Dispose()
                _renderer.Dispose()
            End If

            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Derives all child rectangles from the control's own logical bounds; it runs after
        ''' construction, after text changes, after explicit sizing and on every bounds change.
        ''' </summary>
        Private Sub ArrangeChildren()
            Dim layout As DRAVOLIOOperationProgressBoxLayoutPlan = ResolveLayout(BoundsLogical)
            ApplyChildBoundsIfChanged(_titleLabel, layout.TitleBounds)
            ApplyChildBoundsIfChanged(_progressBar, layout.ProgressBounds)
            ApplyChildBoundsIfChanged(_statusLabel, layout.StatusBounds)
            ' Runs even when no child bounds changed, so the percent label inside the bar is
            ' re-aligned after a text update as well.
            _progressBar.RefreshLabelLayout()
        End Sub

        ''' <summary>
        ''' Skips null controls and rectangles that match within 0.01 on every edge, avoiding
        ''' redundant bound updates.
        ''' </summary>
        Private Shared Sub ApplyChildBoundsIfChanged(control As DRAVOLIOControlBase, bounds As SKRect)
            If control Is Nothing OrElse SameRect(control.BoundsLogical, bounds) Then Return
            control.SetLocalLayoutBoundsInternal(bounds)
        End Sub

        ''' <summary>
        ''' Per-edge tolerance of 0.01 logical units; for example, a left edge moving from 10.000 to
        ''' 10.005 counts as unchanged.
        ''' </summary>
        Private Shared Function SameRect(left As SKRect, right As SKRect) As Boolean
            Return Math.Abs(left.Left - right.Left) <= 0.01F AndAlso
                   Math.Abs(left.Top - right.Top) <= 0.01F AndAlso
                   Math.Abs(left.Right - right.Right) <= 0.01F AndAlso
                   Math.Abs(left.Bottom - right.Bottom) <= 0.01F
        End Function

        Private Shared Function ResolveLayout(owner As SKRect) As DRAVOLIOOperationProgressBoxLayoutPlan
            Return DRAVOLIOOperationProgressBoxPolicy.BuildLayoutPlan(owner)
        End Function

        ''' <summary>
        ''' Both layout queries run the full measurement and keep only one part of the result:
        ''' DesiredSize here, MinSize below.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Desired size depends only on the available size, and minimum size is fixed; the maximum
        ''' is unbounded in both directions. Content and overflow insets come from the same metrics
        ''' helper.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            ' Replaces a missing or incomplete context through EnsureContext before any size is
            ' read from it.
            Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim desiredSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveOperationProgressBoxDesiredSize(resolvedContext.AvailableSize)
            Dim minimumSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveOperationProgressBoxMinimumSize()
            Return DRAVOLIOSizeResolver.FromMeasured(
                desiredSize,
                minimumSize,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                resolvedContext,
                True,
                False,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateOperationProgressBoxContentInset(),
                DRAVOLIOIntrinsicControlSizeMetrics.CreateOperationProgressBoxVisualOverflowInset(),
                DRAVOLIOLayoutInset.Empty,
                False
            )
        End Function

        ''' <summary>
        ''' A null measure context becomes an unbounded available size with default density, scale 1
        ''' and no theme context.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, CType(Nothing, DRAVOLIOThemeContext))
            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            ' Skips drawing when the canvas or theme is missing, or when the pixel area is 2 or
            ' fewer pixels in either direction.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 2.0F OrElse pixelBounds.Height <= 2.0F Then Return
            ' Only the container surface and border go through the renderer, styled by the
            ' material key and the two strengths; the children are separate controls.
            _renderer.Draw(canvas, ctx, pixelBounds, _contract, _progressContract,
                _containerSurfaceMaterialKey, _containerBorderStrength, _containerSurfaceStrength)
        End Sub

        ''' <summary>
        ''' Calls the base first, then re-places the children, so any resize or move of this control
        ''' also moves its children.
        ''' </summary>
        Protected Overrides Sub OnBoundsChanged()
            MyBase.OnBoundsChanged()
            ArrangeChildren()
        End Sub

        ''' <summary>
        ''' Display-only control: it never takes keyboard or pointer focus.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Also removed from pointer routing, so pointer input is not delivered to this control.
        ''' </summary>
        Protected Overrides Function ExcludeFromPointerRouting() As Boolean
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Stateless rule set for ranges, values, percentages, enum fallbacks and tolerances; the
    ''' private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOProgressBarValuePolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Maps only NaN and ±infinity to the fallback; negative and very large finite values pass
        ''' through.
        ''' </summary>
        Friend Shared Function NormalizeRangeEndpoint(value As Double, fallback As Double) As Double
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return fallback
            Return value
        End Function

        ''' <summary>
        ''' For example, (min 100, max 0, value 150) becomes min 0, max 100, value 100; (NaN, NaN,
        ''' 5) becomes 0–100 with value 5.
        ''' </summary>
        Friend Shared Function NormalizeRange(minimum As Double, maximum As Double, value As Double) As DRAVOLIOProgressBarRangeSnapshot
            Dim normalizedMinimum As Double = NormalizeRangeEndpoint(minimum, 0)
            Dim normalizedMaximum As Double = NormalizeRangeEndpoint(maximum, 100)
            ' Reversed endpoints are swapped rather than rejected, so the minimum never exceeds
            ' the maximum after this point.
            If normalizedMaximum < normalizedMinimum Then
                Dim swap As Double = normalizedMinimum
                normalizedMinimum = normalizedMaximum
                normalizedMaximum = swap
            End If

            ' NormalizeValue repeats the endpoint checks, which is harmless here because the
            ' endpoints are already normalized.
            Dim normalizedValue As Double = NormalizeValue(value, normalizedMinimum, normalizedMaximum)
            Return New DRAVOLIOProgressBarRangeSnapshot(normalizedMinimum, normalizedMaximum, normalizedValue)
        End Function

        ''' <summary>
        ''' Normalizes the endpoints itself so it can be called with raw, possibly reversed bounds,
        ''' as the Value setter does.
        ''' </summary>
        Friend Shared Function NormalizeValue(value As Double, minimum As Double, maximum As Double) As Double
            Dim normalizedMinimum As Double = NormalizeRangeEndpoint(minimum, 0)
            Dim normalizedMaximum As Double = NormalizeRangeEndpoint(maximum, 100)
            If normalizedMaximum < normalizedMinimum Then
                Dim swap As Double = normalizedMinimum
                normalizedMinimum = normalizedMaximum
                normalizedMaximum = swap
            End If

            ' A non-finite value becomes the lower bound before clamping, so NaN and +infinity
            ' both end at the minimum instead of the maximum.
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then value = normalizedMinimum
            Return Clamp(value, normalizedMinimum, normalizedMaximum)
        End Function

        ''' <summary>
        ''' Non-finite input becomes 0 and finite input is clamped to 0–100.
        ''' </summary>
        Friend Shared Function NormalizePercent(value As Double) As Double
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return 0
            Return Clamp(value, 0, 100)
        End Function

        ''' <summary>
        ''' For range 20–60 and percent 25 the result is 20 + 40 × 0.25 = 30; NaN maps to 20 and 150
        ''' maps to 60.
        ''' </summary>
        Friend Shared Function ResolveValueFromPercent(minimum As Double, maximum As Double, percent As Double) As Double
            ' The minimum is passed as a placeholder value because only the normalized endpoints
            ' of the snapshot are used.
            Dim range As DRAVOLIOProgressBarRangeSnapshot = NormalizeRange(minimum, maximum, minimum)
            Dim percentValue As Double = NormalizePercent(percent)
            Return range.Minimum + (range.Maximum - range.Minimum) * (percentValue / 100.0)
        End Function

        ''' <summary>
        ''' For range 0–50 and value 10 the result is 0.2. An empty range returns 0 before dividing,
        ''' and the extra checks keep the result within 0–1.
        ''' </summary>
        Friend Shared Function ResolveProgressFraction(minimum As Double, maximum As Double, value As Double) As Single
            Dim range As DRAVOLIOProgressBarRangeSnapshot = NormalizeRange(minimum, maximum, value)
            If range.Maximum <= range.Minimum Then Return 0.0F
            Dim fraction As Double = (range.Value - range.Minimum) / (range.Maximum - range.Minimum)
            If Double.IsNaN(fraction) OrElse Double.IsInfinity(fraction) Then Return 0.0F
            ' Defensive bounds; after NormalizeRange clamps the value, the fraction already lies
            ' between 0 and 1.
            If fraction < 0 Then Return 0.0F
            If fraction > 1 Then Return 1.0F
            Return CSng(fraction)
        End Function

        ''' <summary>
        ''' The result is always an integer between 0 and 100 followed by "%", formatted with the
        ''' invariant culture so digits never vary by locale.
        ''' </summary>
        Friend Shared Function ResolvePercentText(minimum As Double, maximum As Double, value As Double) As String
            ' The multiplication happens in single precision before rounding, so borderline halves
            ' can round differently from exact decimal arithmetic.
            Dim percent As Integer = CInt(Math.Round(CDbl(ResolveProgressFraction(minimum, maximum, value) * 100.0F), MidpointRounding.AwayFromZero))
            If percent < 0 Then percent = 0
            If percent > 100 Then percent = 100
            Return percent.ToString(System.Globalization.CultureInfo.InvariantCulture) & "%"
        End Function

        ''' <summary>
        ''' Formats "value / maximum" with at most three decimals, e.g. range 0–100 and value 42.5
        ''' give "42.5 / 100"; the minimum is not part of the text.
        ''' </summary>
        Friend Shared Function ResolveAccessibleValueText(minimum As Double, maximum As Double, value As Double) As String
            Dim range As DRAVOLIOProgressBarRangeSnapshot = NormalizeRange(minimum, maximum, value)
            Return range.Value.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & " / " &
                   range.Maximum.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The enum fallbacks below all work the same way: listed members pass through and any
        ''' other numeric value maps to a fixed default.
        ''' </summary>
        Friend Shared Function NormalizeVisualState(value As DRAVOLIOProgressBarState) As DRAVOLIOProgressBarState
            Select Case value
                Case DRAVOLIOProgressBarState.Normal,
                     DRAVOLIOProgressBarState.Success,
                     DRAVOLIOProgressBarState.Warning,
                     DRAVOLIOProgressBarState.Danger
                    Return value
                Case Else
                    Return DRAVOLIOProgressBarState.Normal
            End Select
        End Function

        ''' <summary>
        ''' Only None and ContainedField are accepted; anything else becomes None.
        ''' </summary>
        Friend Shared Function NormalizeFrameMode(value As DRAVOLIOProgressBarFrameMode) As DRAVOLIOProgressBarFrameMode
            Select Case value
                Case DRAVOLIOProgressBarFrameMode.None,
                     DRAVOLIOProgressBarFrameMode.ContainedField
                    Return value
                Case Else
                    Return DRAVOLIOProgressBarFrameMode.None
            End Select
        End Function

        ''' <summary>
        ''' Trims surrounding whitespace; null, empty or blank input returns the default platform
        ''' material key.
        ''' </summary>
        Friend Shared Function NormalizeContainerMaterialKey(value As String) As String
            Dim normalized As String = If(value, String.Empty).Trim()
            If normalized.Length = 0 Then Return "surface.material.platform-default"
            Return normalized
        End Function

        ''' <summary>
        ''' Anything other than ThemeDefault and Level1–Level6 becomes ThemeDefault.
        ''' </summary>
        Friend Shared Function NormalizeSurfaceStrength(value As DRAVOLIOSurfaceStrength) As DRAVOLIOSurfaceStrength
            Select Case value
                Case DRAVOLIOSurfaceStrength.ThemeDefault,
                     DRAVOLIOSurfaceStrength.Level1,
                     DRAVOLIOSurfaceStrength.Level2,
                     DRAVOLIOSurfaceStrength.Level3,
                     DRAVOLIOSurfaceStrength.Level4,
                     DRAVOLIOSurfaceStrength.Level5,
                     DRAVOLIOSurfaceStrength.Level6
                    Return value
                Case Else
                    Return DRAVOLIOSurfaceStrength.ThemeDefault
            End Select
        End Function

        ''' <summary>
        ''' Unknown size values fall back to Default.
        ''' </summary>
        Friend Shared Function NormalizeSizeMode(value As DRAVOLIOProgressBarSize) As DRAVOLIOProgressBarSize
            Select Case value
                Case DRAVOLIOProgressBarSize.Compact,
                     DRAVOLIOProgressBarSize.Jumbo,
                     DRAVOLIOProgressBarSize.Large,
                     DRAVOLIOProgressBarSize.Default
                    Return value
                Case Else
                    Return DRAVOLIOProgressBarSize.Default
            End Select
        End Function

        ''' <summary>
        ''' Unknown placements fall back to None, which differs from the InsideCenter placement this
        ''' box configures.
        ''' </summary>
        Friend Shared Function NormalizeLabelPlacement(value As DRAVOLIOProgressBarLabelPlacement) As DRAVOLIOProgressBarLabelPlacement
            Select Case value
                Case DRAVOLIOProgressBarLabelPlacement.None,
                     DRAVOLIOProgressBarLabelPlacement.Left,
                     DRAVOLIOProgressBarLabelPlacement.InsideCenter,
                     DRAVOLIOProgressBarLabelPlacement.Right,
                     DRAVOLIOProgressBarLabelPlacement.Top,
                     DRAVOLIOProgressBarLabelPlacement.Bottom
                    Return value
                Case Else
                    Return DRAVOLIOProgressBarLabelPlacement.None
            End Select
        End Function

        ''' <summary>
        ''' Turns NaN, infinity and negative extents into 0 and returns every other value unchanged.
        ''' </summary>
        Friend Shared Function NormalizeLogicalExtent(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        ''' <summary>
        ''' Expects minimum ≤ maximum, which the callers ensure by swapping first. A NaN value fails
        ''' both comparisons and is returned as is, so callers filter NaN beforehand.
        ''' </summary>
        Friend Shared Function Clamp(value As Double, minimum As Double, maximum As Double) As Double
            If value < minimum Then Return minimum
            If value > maximum Then Return maximum
            Return value
        End Function

        ''' <summary>
        ''' Absolute tolerance of 1e-7 regardless of magnitude.
        ''' </summary>
        Friend Shared Function NearlyEqual(left As Double, right As Double) As Boolean
            ' NaN never counts as equal, not even to another NaN, so a NaN comparison always
            ' reports a change.
            If Double.IsNaN(left) OrElse Double.IsNaN(right) Then Return False
            ' Infinities count as equal only when both have the same sign.
            If Double.IsInfinity(left) OrElse Double.IsInfinity(right) Then Return left.Equals(right)
            Return Math.Abs(left - right) < 0.0000001
        End Function

        ''' <summary>
        ''' Coarser tolerance of 0.001 for single-precision values; there is no special handling of
        ''' NaN here.
        ''' </summary>
        Friend Shared Function NearlyEqual(left As Single, right As Single) As Boolean
            Return Math.Abs(left - right) < 0.001F
        End Function

        ''' <summary>
        ''' Capability flags with fixed results; each of these four functions always returns True.
        ''' </summary>
        Friend Shared Function HasDeterminateRangePolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasStateTonePolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasLabelPlacementPolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoAnimationClockRoute() As Boolean
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Immutable triple returned by NormalizeRange; holding the three values together lets callers
    ''' take the swapped endpoints and the clamped value in one step.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOProgressBarRangeSnapshot

        Friend Sub New(minimum As Double, maximum As Double, value As Double)
            Me.Minimum = minimum
            Me.Maximum = maximum
            Me.Value = value
        End Sub

        Friend ReadOnly Property Minimum As Double
        Friend ReadOnly Property Maximum As Double
        Friend ReadOnly Property Value As Double

    End Class

    ''' <summary>
    ''' Immutable record of a status plus seven capability flags, all set once through the
    ''' constructor.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOProgressBarReadinessManifest

        Friend Sub New(
            status As DRAVOLIOProgressBarReadinessStatus,
            hasValuePolicy As Boolean,
            hasStateTonePolicy As Boolean,
            hasLabelPlacementPolicy As Boolean,
            hasSurfaceMaterialBoundary As Boolean,
            hasAccessibleValueTextPolicy As Boolean,
            animationClockRouteAbsent As Boolean,
            parallelProgressRouteAbsent As Boolean)

            Me.Status = status
            Me.HasValuePolicy = hasValuePolicy
            Me.HasStateTonePolicy = hasStateTonePolicy
            Me.HasLabelPlacementPolicy = hasLabelPlacementPolicy
            Me.HasSurfaceMaterialBoundary = hasSurfaceMaterialBoundary
            Me.HasAccessibleValueTextPolicy = hasAccessibleValueTextPolicy
            Me.AnimationClockRouteAbsent = animationClockRouteAbsent
            Me.ParallelProgressRouteAbsent = parallelProgressRouteAbsent
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOProgressBarReadinessStatus
        Friend ReadOnly Property HasValuePolicy As Boolean
        Friend ReadOnly Property HasStateTonePolicy As Boolean
        Friend ReadOnly Property HasLabelPlacementPolicy As Boolean
        Friend ReadOnly Property HasSurfaceMaterialBoundary As Boolean
        Friend ReadOnly Property HasAccessibleValueTextPolicy As Boolean
        Friend ReadOnly Property AnimationClockRouteAbsent As Boolean
        Friend ReadOnly Property ParallelProgressRouteAbsent As Boolean

        ''' <summary>
        ''' Returns the fixed current report: status Ready with every flag set to True.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOProgressBarReadinessManifest
            Return New DRAVOLIOProgressBarReadinessManifest(
                DRAVOLIOProgressBarReadinessStatus.Ready,
                True,
                True,
                True,
                True,
                True,
                True,
                True)
        End Function

    End Class

End Namespace
