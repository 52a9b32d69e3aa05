' Holds the button's public and internal settings, the click action and the fluent builders.
' Almost every property setter follows one pattern: normalize the input through
' DRAVOLIOButtonActivationPolicy, return early when nothing changed, store the value, raise the
' matching change event, then request layout and/or a repaint. PerformClick is the one activation
' path for programmatic, pointer and keyboard clicks. It is gated by CanActivate and runs the
' Command delegate before the Click event. The sizing members feed the min and preferred hints
' into DRAVOLIOIntrinsicControlSizeMetrics for both the immediate sizing path and the
' layout-engine path. The With and As builders call these same setters and return the instance for
' chaining.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports Privarex.UI.Components
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports System.ComponentModel

Namespace Controls
Partial Public NotInheritable Class DRAVOLIOButton

    ' ============================================================
    ' Public state/config API
    ' ============================================================

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            ' The comparison below uses the normalized value, not the raw input, so two inputs
            ' that normalize to the same string count as no change and raise nothing.
            Dim normalized As String = DRAVOLIOButtonActivationPolicy.NormalizeText(value)
            ' Ordinal comparison, so a change that differs only in letter case still counts as a
            ' new value and repaints.
            If String.Equals(_text, normalized, StringComparison.Ordinal) Then
                Return
            End If

            ' This must run before _text is overwritten, because the policy needs both the old and
            ' the new string; moving the assignment above it would compare the new text with
            ' itself.
            Dim requiresLayout As Boolean = DRAVOLIOButtonActivationPolicy.RequiresLayoutInvalidation(_text, normalized)
            _text = normalized
            ' The new value is already stored when listeners are notified, so handlers reading
            ' Text or EffectiveText see the updated label.
            RaiseTextChanged()

            If requiresLayout Then
                InvalidateLayoutSlotInternal()
            End If

            ' A repaint is requested on every real change, even when the policy decides the
            ' measured size is unaffected.
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Mirrors Text and also raises TextChanged, because this string becomes the painted label
    ''' whenever the button is busy.
    ''' </summary>
    Public Property BusyText As String
        Get
            Return _busyText
        End Get
        Set(value As String)
            Dim normalized As String = DRAVOLIOButtonActivationPolicy.NormalizeText(value)
            If String.Equals(_busyText, normalized, StringComparison.Ordinal) Then
                Return
            End If

            Dim requiresLayout As Boolean = DRAVOLIOButtonActivationPolicy.RequiresLayoutInvalidation(_busyText, normalized)
            _busyText = normalized
            RaiseTextChanged()

            If requiresLayout Then
                InvalidateLayoutSlotInternal()
            End If

            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Busy text wins only when busy and non-empty. For example, IsBusy True with BusyText "Saving"
    ''' returns "Saving", but IsBusy True with an empty BusyText falls back to Text.
    ''' </summary>
    Public ReadOnly Property EffectiveText As String
        Get
            If _isBusy AndAlso Not String.IsNullOrEmpty(_busyText) Then
                Return _busyText
            End If

            Return _text
        End Get
    End Property

    ''' <summary>
    ''' Unlike the text properties, this setter only raises TooltipChanged; it requests neither
    ''' layout nor a repaint.
    ''' </summary>
    Public Property Tooltip As String Implements IMASTooltipProvider.Tooltip
        Get
            Return _tooltip
        End Get
        Set(value As String)
            Dim normalized As String = DRAVOLIOButtonActivationPolicy.NormalizeTooltip(value)
            If String.Equals(_tooltip, normalized, StringComparison.Ordinal) Then
                Return
            End If

            _tooltip = normalized
            RaiseEvent TooltipChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Public Property Personality As DRAVOLIOButtonPersonality
        Get
            Return _personality
        End Get
        Set(value As DRAVOLIOButtonPersonality)
            ' The enum is normalized before comparison, so a value the policy maps onto the
            ' current one is treated as no change.
            value = NormalizePersonality(value)
            If _personality = value Then
                Return
            End If

            _personality = value
            RaiseEvent PersonalityChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Set
    End Property

    Public Property Intent As DRAVOLIOButtonIntent
        Get
            Return _intent
        End Get
        Set(value As DRAVOLIOButtonIntent)
            value = NormalizeIntent(value)
            If _intent = value Then
                Return
            End If

            _intent = value
            RaiseEvent IntentChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Set
    End Property

    Public Property IsDefaultButton As Boolean
        Get
            Return _isDefaultButton
        End Get
        Set(value As Boolean)
            If _isDefaultButton = value Then
                Return
            End If

            _isDefaultButton = value
            RaiseEvent DefaultButtonChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Bracketed because Default is a Visual Basic keyword. It forwards to IsDefaultButton, so the
    ''' change event and repaint happen once, with no separate backing field.
    ''' </summary>
    Public Property [Default] As Boolean
        Get
            Return IsDefaultButton
        End Get
        Set(value As Boolean)
            IsDefaultButton = value
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            If _isSelected = value Then
                Return
            End If

            _isSelected = value
            RaiseEvent SelectedChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Order matters: BusyChanged fires first, then the interaction state's enabled flag is
    ''' resynced from the busy and DisableWhileBusy combination. Layout is always invalidated
    ''' because the painted label may switch between Text and BusyText.
    ''' </summary>
    Public Property IsBusy As Boolean
        Get
            Return _isBusy
        End Get
        Set(value As Boolean)
            If _isBusy = value Then
                Return
            End If

            _isBusy = value
            RaiseEvent BusyChanged(Me, EventArgs.Empty)
            SyncInteractionEnabledState()
            InvalidateLayoutSlotInternal()
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' No change event is raised here. The interaction state is still resynced so a button that is
    ''' already busy immediately becomes enabled or disabled; layout is untouched because the label
    ''' does not change.
    ''' </summary>
    Public Property DisableWhileBusy As Boolean
        Get
            Return _disableWhileBusy
        End Get
        Set(value As Boolean)
            If _disableWhileBusy = value Then
                Return
            End If

            _disableWhileBusy = value
            SyncInteractionEnabledState()
            InvalidateVisual()
        End Set
    End Property

    Public Property IconPlacement As DRAVOLIOButtonIconPlacement
        Get
            Return _iconPlacement
        End Get
        Set(value As DRAVOLIOButtonIconPlacement)
            value = NormalizeIconPlacement(value)
            If _iconPlacement = value Then
                Return
            End If

            _iconPlacement = value
            RaiseEvent IconChanged(Me, EventArgs.Empty)
            InvalidateLayoutSlotInternal()
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' True when either delegate is set, so an icon supplied only as the emphasis variant still
    ''' counts for sizing.
    ''' </summary>
    Public ReadOnly Property HasIcon As Boolean
        Get
            Return _drawIcon IsNot Nothing OrElse _drawIconEmphasis IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Advanced size hint for low-level layout containers. Left-click /
    ''' tap hitboxes are expanded by DRAVOLIOLayoutEngine to at least 48 DU
    ''' even when the visual bounds are smaller.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Property MinWidth As Single
        Get
            Return _minWidth
        End Get
        Set(value As Single)
            ' Changes smaller than 0.001 are ignored, to avoid churn from float noise. This setter
            ' repaints but does not call InvalidateLayoutSlotInternal, so layout learns of the new
            ' hint only through SizeHintsChanged.
            Dim normalized As Single = NormalizeExtent(value)
            If Math.Abs(_minWidth - normalized) < 0.001F Then
                Return
            End If

            _minWidth = normalized
            RaiseEvent SizeHintsChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Advanced size hint for low-level layout containers. Left-click /
    ''' tap hitboxes are expanded by DRAVOLIOLayoutEngine to at least 48 DU
    ''' even when the visual bounds are smaller.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Property MinHeight As Single
        Get
            Return _minHeight
        End Get
        Set(value As Single)
            ' Same rules as MinWidth. SetBounds also uses this value as a floor for the height it
            ' applies.
            Dim normalized As Single = NormalizeExtent(value)
            If Math.Abs(_minHeight - normalized) < 0.001F Then
                Return
            End If

            _minHeight = normalized
            RaiseEvent SizeHintsChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Property PreferredWidth As Single
        Get
            Return _preferredWidth
        End Get
        Set(value As Single)
            ' Normalized and compared with the same 0.001 tolerance. The value feeds both
            ' GetPreferredSize and the intrinsic desired-size measurement.
            Dim normalized As Single = NormalizeExtent(value)
            If Math.Abs(_preferredWidth - normalized) < 0.001F Then
                Return
            End If

            _preferredWidth = normalized
            RaiseEvent SizeHintsChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Property PreferredHeight As Single
        Get
            Return _preferredHeight
        End Get
        Set(value As Single)
            ' Same pattern as PreferredWidth, using the vertical hint.
            Dim normalized As Single = NormalizeExtent(value)
            If Math.Abs(_preferredHeight - normalized) < 0.001F Then
                Return
            End If

            _preferredHeight = normalized
            RaiseEvent SizeHintsChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Set
    End Property

    Public Property Command As Action(Of DRAVOLIOButton)
        Get
            Return _command
        End Get
        Set(value As Action(Of DRAVOLIOButton))
            ' Compared by reference, so assigning a different delegate instance that targets the
            ' same method still counts as a change and raises CommandChanged.
            If ReferenceEquals(_command, value) Then
                Return
            End If

            _command = value
            RaiseEvent CommandChanged(Me, EventArgs.Empty)
        End Set
    End Property

    ' ============================================================
    ' Action API
    ' ============================================================

    Public Sub PerformClick()
        ' Programmatic clicks obey the same policy as pointer and keyboard activation, so a
        ' disabled, hidden or blocked busy button does nothing here.
        If Not CanActivate() Then
            Return
        End If

        If _command IsNot Nothing Then
            ' The command and the Click event each sit in their own Try, so an exception from the
            ' command still lets Click listeners run. Failures are routed to the silencer and
            ' never propagate to the caller.
            Try
                _command(Me)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOButton.Command",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    NameOf(PerformClick),
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Buttons\DRAVOLIOButton\Control\DRAVOLIOButton.Api.vb",
                    286)
            End Try
        End If

        Try
            ' Click always fires after the command, so event handlers can observe any state the
            ' command changed.
            RaiseEvent Click(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "DRAVOLIOButton.Click",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                NameOf(PerformClick),
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Buttons\DRAVOLIOButton\Control\DRAVOLIOButton.Api.vb",
                293)
        End Try

        ' One repaint after both callbacks, whether or not either of them succeeded.
        InvalidateVisual()
    End Sub

    ' ============================================================
    ' Host API
    ' ============================================================

    Public Function CanActivate() As Boolean
        ' Considers visibility as well as enabled and busy state. CanRenderAsEnabled ignores
        ' Visible, so an invisible button can look enabled but cannot be activated.
        Return DRAVOLIOButtonActivationPolicy.CanActivate(Me.Enabled, Me.Visible, _isBusy, _disableWhileBusy)
    End Function

    Public Sub SelectButton()
        IsSelected = True
    End Sub

    Public Sub DeselectButton()
        IsSelected = False
    End Sub

    ''' <summary>
    ''' A busyText of Nothing keeps the existing busy label, while an empty string replaces it,
    ''' making EffectiveText fall back to Text. The label is set before the flag so the busy repaint
    ''' already shows the new text.
    ''' </summary>
    Public Sub SetBusy(Optional value As Boolean = True, Optional busyText As String = Nothing)
        If busyText IsNot Nothing Then
            Me.BusyText = busyText
        End If

        IsBusy = value
    End Sub

    Public Sub ClearBusy()
        IsBusy = False
    End Sub

    ''' <summary>
    ''' Bounds are in DU and are treated as root-local coordinates.
    ''' On WinForms this is effectively client coordinates.
    ''' </summary>
    Friend Sub SetBounds(bounds As SKRect)
        ' Unpacks the rectangle into origin and size so both overloads share one normalization
        ' path.
        SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
    End Sub

    ''' <summary>
    ''' Advanced low-level bounds setter. Visual bounds remain exact;
    ''' touch-sized enforcement belongs to measurement/layout, not to the
    ''' component geometry API.
    ''' </summary>
    Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
        ' Width and height are raised to at least the min hints; coordinates are not clamped. For
        ' example, with MinWidth 32, a call (10, 5, 20, 40) gives the rect (10, 5, 42, 45),
        ' assuming normalization leaves those values as they are.
        Dim normalizedX As Single = NormalizeCoordinate(x)
        Dim normalizedY As Single = NormalizeCoordinate(y)
        Dim normalizedWidth As Single = Math.Max(NormalizeExtent(width), _minWidth)
        Dim normalizedHeight As Single = Math.Max(NormalizeExtent(height), _minHeight)

        SetLocalLayoutBoundsInternal(New SKRect(
            normalizedX,
            normalizedY,
            normalizedX + normalizedWidth,
            normalizedY + normalizedHeight))
    End Sub

    ''' <summary>
    ''' Single immediate-path sizing truth. Do not add a second preferred
    ''' size policy here; existing callers wrap this method.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function GetPreferredSize(Optional fallbackWidth As Single = 0.0F, Optional fallbackHeight As Single = 0.0F) As SKSize
        ' All the combination rules live in the metrics helper; this method only passes on the
        ' stored hints and the caller's fallbacks.
        Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveButtonPreferredSize(
            _preferredWidth,
            _preferredHeight,
            fallbackWidth,
            fallbackHeight,
            _minWidth,
            _minHeight)
    End Function

    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        ' Both layout-participant methods run the full intrinsic measurement and read one field of
        ' the result. They use the control's current SizeIntent, not a caller-chosen one.
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        ' The context is passed through EnsureContext before use, so a missing context still
        ' yields a usable density for the hit-area calculation.
        Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim desiredSize As SKSize = ResolveIntrinsicDesiredSize(sizeContext)
        Dim minimumSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveButtonMinimumSize(_minWidth, _minHeight)
        ' The hit area can extend past the desired size; the overflow is computed from that size
        ' and the context density, leaving the visual size itself unchanged.
        Dim hitOverflow As DRAVOLIOLayoutInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desiredSize, sizeContext.Density)
        Dim contentPadding As DRAVOLIOLayoutInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateButtonContentInset()

        ' The maximum is unbounded in both directions, so the control itself imposes no upper size
        ' limit.
        Return DRAVOLIOSizeResolver.FromMeasured(
            desiredSize,
            minimumSize,
            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
            intent,
            sizeContext,
            False,
            False,
            contentPadding,
            DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset,
            hitOverflow,
            False)
    End Function

    Friend Function ResolveLayoutSemanticBounds(
                                               outerBounds As SKRect,
                                               sizeResult As DRAVOLIOSizeResult,
                                               defaultSlot As DRAVOLIOLayoutSlot) As DRAVOLIOLayoutSemanticBounds Implements IMASLayoutSemanticBoundsProvider.ResolveLayoutSemanticBounds
        ' The outer bounds and the measured size are ignored; the semantic bounds depend only on
        ' the default slot.
        Return DRAVOLIOLayoutSemanticBoundsPolicy.ForInteractiveControlSurface(defaultSlot)
    End Function

    ''' <summary>
    ''' There is no equality check, so every call raises IconChanged and invalidates layout and
    ''' visuals, even when the same delegates or two Nothing values are passed.
    ''' </summary>
    Public Sub SetIcon(drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor),
                       Optional drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing)
        _drawIcon = drawIcon
        _drawIconEmphasis = drawIconEmphasis
        RaiseEvent IconChanged(Me, EventArgs.Empty)
        InvalidateLayoutSlotInternal()
        InvalidateVisual()
    End Sub

    Public Sub ClearIcon()
        ' Unlike SetIcon, clearing is a no-op when no icon is set, so repeated calls raise
        ' nothing.
        If _drawIcon Is Nothing AndAlso _drawIconEmphasis Is Nothing Then
            Return
        End If

        _drawIcon = Nothing
        _drawIconEmphasis = Nothing
        RaiseEvent IconChanged(Me, EventArgs.Empty)
        InvalidateLayoutSlotInternal()
        InvalidateVisual()
    End Sub

    ' ============================================================
    ' Fluent API
    ' ============================================================

    Friend Function WithBounds(bounds As SKRect) As DRAVOLIOButton
        SetBounds(bounds)
        Return Me
    End Function

    Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOButton
        SetBounds(x, y, width, height)
        Return Me
    End Function

    Public Function WithText(value As String) As DRAVOLIOButton
        Me.Text = value
        Return Me
    End Function

    Public Function WithBusyText(value As String) As DRAVOLIOButton
        Me.BusyText = value
        Return Me
    End Function

    Public Function WithTooltip(value As String) As DRAVOLIOButton
        Tooltip = value
        Return Me
    End Function

    Public Function WithIntent(value As DRAVOLIOButtonIntent) As DRAVOLIOButton
        Intent = value
        Return Me
    End Function

    Public Function WithPersonality(value As DRAVOLIOButtonPersonality) As DRAVOLIOButton
        Personality = value
        Return Me
    End Function

    Public Function WithDefaultButton(Optional value As Boolean = True) As DRAVOLIOButton
        IsDefaultButton = value
        Return Me
    End Function

    Public Function WithSelected(Optional value As Boolean = True) As DRAVOLIOButton
        IsSelected = value
        Return Me
    End Function

    Public Function WithBusy(Optional value As Boolean = True, Optional busyText As String = Nothing) As DRAVOLIOButton
        SetBusy(value, busyText)
        Return Me
    End Function

    Public Function WithDisableWhileBusy(Optional value As Boolean = True) As DRAVOLIOButton
        DisableWhileBusy = value
        Return Me
    End Function

    Public Function WithCommand(action As System.Action(Of DRAVOLIOButton)) As DRAVOLIOButton
        Command = action
        Return Me
    End Function

    Public Function WithIcon(drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor),
                             Optional drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing) As DRAVOLIOButton
        SetIcon(drawIcon, drawIconEmphasis)
        Return Me
    End Function

    Public Function WithIconPlacement(value As DRAVOLIOButtonIconPlacement) As DRAVOLIOButton
        IconPlacement = value
        Return Me
    End Function

    Public Function WithoutIcon() As DRAVOLIOButton
        ClearIcon()
        Return Me
    End Function

    ''' <summary>
    ''' Width and height go through separate setters, so one call can raise SizeHintsChanged up to
    ''' twice.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function WithMinSize(width As Single, height As Single) As DRAVOLIOButton
        MinWidth = width
        MinHeight = height
        Return Me
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function WithPreferredSize(width As Single, height As Single) As DRAVOLIOButton
        PreferredWidth = width
        PreferredHeight = height
        Return Me
    End Function

    Friend Function OnClick(action As Action) As DRAVOLIOButton
        ' Each call adds another handler that is never removed here, so calling it twice runs the
        ' action twice per click. Nothing is ignored.
        If action Is Nothing Then Return Me
        AddHandler Me.Click, Sub(sender, e) action()
        Return Me
    End Function

    Friend Function OnClick(action As Action(Of DRAVOLIOButton)) As DRAVOLIOButton
        If action Is Nothing Then Return Me
        ' The lambda captures this instance and passes it on, rather than the sender argument.
        AddHandler Me.Click, Sub(sender, e) action(Me)
        Return Me
    End Function

    Public Function AsPrimary() As DRAVOLIOButton
        Intent = DRAVOLIOButtonIntent.Primary
        Return Me
    End Function

    ''' <summary>
    ''' Sets the visual intent only. The default-button flag is set by AsDefaultAction.
    ''' </summary>
    Public Function AsDefault() As DRAVOLIOButton
        Intent = DRAVOLIOButtonIntent.Default
        Return Me
    End Function

    Public Function AsSubtle() As DRAVOLIOButton
        Intent = DRAVOLIOButtonIntent.Subtle
        Return Me
    End Function

    Public Function AsDanger() As DRAVOLIOButton
        Intent = DRAVOLIOButtonIntent.Danger
        Return Me
    End Function

    Public Function AsDRAVOLIO() As DRAVOLIOButton
        Personality = DRAVOLIOButtonPersonality.DRAVOLIO
        Return Me
    End Function

    Public Function AsTal() As DRAVOLIOButton
        Personality = DRAVOLIOButtonPersonality.Tal
        Return Me
    End Function

    ''' <summary>
    ''' Marks the button as the default action without touching Intent.
    ''' </summary>
    Public Function AsDefaultAction() As DRAVOLIOButton
        IsDefaultButton = True
        Return Me
    End Function

    Public Function AsSelected() As DRAVOLIOButton
        IsSelected = True
        Return Me
    End Function

    ''' <summary>
    ''' Delegates to the inherited SetSize, whose intent is what the layout measurement methods read
    ''' through SizeIntent.
    ''' </summary>
    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOButton
        SetSize(sizeIntent)
        Return Me
    End Function

End Class
End Namespace
