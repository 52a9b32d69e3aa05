' Implements a two-slot color picker whose primary and secondary colors, active slot and optional
' apply-color toggle all live in one shared state object. Layout, hit testing and painting are
' delegated to separate layout, controller and renderer helpers. Each paint recomputes the
' geometry, caches it in _lastLayout and hands it to the renderer, and the pointer handlers then
' hit-test and drag against that cached geometry, so a pointer event is read with the layout of
' the most recent paint. Property setters and pointer handlers change the state, start a short
' feedback animation, raise ColorChanged (flagged as live preview during drags and as committed
' otherwise) and request a redraw. Two timeline runners drive a slot-switch arc and a value pulse
' that are drawn over the renderer's output, and starting one stops and resets the other. Sizing
' requests from both the intrinsic-size and layout-participant contracts funnel into the shared
' surface layout resolver.
#Region "Imports"

Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports SkiaSharp

#End Region

Namespace Components

    ''' <summary>
    ''' Dual-slot HSV color picker with live SV preview and circular hue editing.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOColorPicker
        Inherits DRAVOLIOControlBase
        Implements IMASIntrinsicSizeContract, IMASSurfaceLayoutContract, IMASLayoutParticipant

#Region "-------------------- Fields --------------------"

        ''' <summary>
        ''' Holds mutable per-instance interaction and color state.
        ''' </summary>
        Private ReadOnly _state As DRAVOLIOColorPickerState
        ''' <summary>
        ''' Calculates deterministic geometry from the current layout contract.
        ''' </summary>
        Private ReadOnly _layout As DRAVOLIOColorPickerLayoutEngine
        ''' <summary>
        ''' Resolves hit testing and translates pointer gestures into state changes.
        ''' </summary>
        Private ReadOnly _controller As DRAVOLIOColorPickerController
        ''' <summary>
        ''' Paints the color picker using current theme tokens and cached hue geometry.
        ''' </summary>
        Private ReadOnly _renderer As DRAVOLIOColorPickerRenderer

        ''' <summary>
        ''' Caches the most recently computed layout so pointer routing and rendering share geometry.
        ''' </summary>
        Private _lastLayout As DRAVOLIOColorPickerLayoutEngine.Layout
        ''' <summary>
        ''' Mirrors dispose so event entry points can no-op safely before base cleanup finishes.
        ''' </summary>
        Private _disposedLocal As Boolean

        ''' <summary>
        ''' Raised when the active or paired color changes.
        ''' </summary>
        Public Event ColorChanged As EventHandler(Of DRAVOLIOColorPickerColorChangedEventArgs)
        ''' <summary>
        ''' Raised when the apply-color option is toggled.
        ''' </summary>
        Public Event ApplyColorChanged As EventHandler
        ''' <summary>
        ''' Raised when the internal preview starts a tracked user edit.
        ''' </summary>
        Public Event EditingStarted As EventHandler
        ''' <summary>
        ''' Raised when the internal preview finishes a tracked user edit.
        ''' </summary>
        Public Event EditingEnded As EventHandler

        ''' <summary>
        ''' Runs the slot-switch arc animation; it is replaced on each new slot change and disposed
        ''' whenever slot motion is stopped.
        ''' </summary>
        Private _slotMotionRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' Normalized slot the arc starts from; its start angle is interpolated toward the angle of
        ''' _slotMotionTo.
        ''' </summary>
        Private _slotMotionFrom As DRAVOLIOColorPickerSlot
        Private _slotMotionTo As DRAVOLIOColorPickerSlot
        ''' <summary>
        ''' Arc progress from 0 to 1; 1 means finished, which also makes the arc fully transparent
        ''' through MotionAlpha.
        ''' </summary>
        Private _slotMotionProgress As Single
        ''' <summary>
        ''' Gates drawing of the slot-switch arc; cleared whenever slot motion is stopped with a
        ''' reset.
        ''' </summary>
        Private _hasSlotMotion As Boolean

        ''' <summary>
        ''' Runs the pulse drawn around the saturation/value marker after a value change, a toggle
        ''' or the start of a drag.
        ''' </summary>
        Private _valueMotionRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' Pulse progress from 0 to 1; the ring grows and fades as it rises.
        ''' </summary>
        Private _valueMotionProgress As Single
        ''' <summary>
        ''' Gates drawing of the value pulse in the motion overlay.
        ''' </summary>
        Private _hasValueMotion As Boolean
        ''' <summary>
        ''' Component contract resolved once for the type and passed to the renderer on every paint.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOColorPicker))

#End Region

#Region "-------------------- Constructor --------------------"

        ''' <summary>
        ''' Both progresses start at 1 and both motion flags start False, so nothing is overlaid
        ''' until a change starts an animation.
        ''' </summary>
        Public Sub New()
            _state = New DRAVOLIOColorPickerState()
            _layout = New DRAVOLIOColorPickerLayoutEngine()
            _controller = New DRAVOLIOColorPickerController()
            _renderer = New DRAVOLIOColorPickerRenderer()
            _slotMotionFrom = DRAVOLIOColorPickerSlot.Primary
            _slotMotionTo = DRAVOLIOColorPickerSlot.Primary
            _slotMotionProgress = 1.0F
            _valueMotionProgress = 1.0F
        End Sub

#End Region

#Region "-------------------- Methodes --------------------"

        ''' <summary>
        ''' Creates a color picker with default dual-slot state.
        ''' </summary>
        Public Shared Function Create() As DRAVOLIOColorPicker

            Return New DRAVOLIOColorPicker()

        End Function

        ''' <summary>
        ''' Creates the default color picker configuration with primary selection active.
        ''' </summary>
        Friend Shared Function [Default]() As DRAVOLIOColorPicker

            ' Order matters in such chains: ApplyColorChecked ignores True while the option is
            ' hidden, so a chain that checks the box must enable the option first.
            Return New DRAVOLIOColorPicker() _
                .WithActiveSlot(DRAVOLIOColorPickerSlot.Primary) _
                .WithApplyColorOption(False) _
                .WithApplyColorChecked(False) _
                .WithApplyColorText("Apply color")

        End Function

#End Region

#Region "-------------------- Properties --------------------"

        ''' <summary>
        ''' Gets or sets the primary color payload.
        ''' </summary>
        Public Property PrimaryColor As SKColor

            Get

                ' Reads straight from the shared state, which the controller also changes during
                ' pointer gestures.
                Return _state.PrimaryColor

            End Get

            Set(value As SKColor)

                ' Equal colors return early, so reassigning the current value starts no animation
                ' and raises no event.
                If _state.PrimaryColor = value Then Return

                _state.PrimaryColor = value
                StartColorPickerValueMotion(DRAVOLIOMotionTokenId.ValueChange)
                ' Raised as a committed change even when the primary slot is not the active one;
                ' subscribers receive both colors and the active slot.
                RaiseColorChanged(False)
                InvalidateVisual()

            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the secondary color payload.
        ''' </summary>
        Public Property SecondaryColor As SKColor
            Get

                Return _state.SecondaryColor

            End Get

            Set(value As SKColor)

                If _state.SecondaryColor = value Then Return

                _state.SecondaryColor = value
                ' The pulse is drawn at the active slot's saturation/value marker, which is not
                ' necessarily the color edited here.
                StartColorPickerValueMotion(DRAVOLIOMotionTokenId.ValueChange)
                RaiseColorChanged(False)
                InvalidateVisual()

            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the currently selected color slot.
        ''' </summary>
        Public Property ActiveSlot As DRAVOLIOColorPickerSlot
            Get

                Return _state.ActiveSlot

            End Get

            Set(value As DRAVOLIOColorPickerSlot)

                ' Any value other than Secondary, including an out-of-range cast, becomes Primary,
                ' so the state only holds the two defined slots.
                Dim nextSlot = NormalizeSlot(value)
                If _state.ActiveSlot = nextSlot Then Return

                ' The old slot is captured before the write so the arc animation can sweep from it
                ' to the new slot.
                Dim previousSlot = _state.ActiveSlot
                _state.ActiveSlot = nextSlot
                StartColorPickerSlotMotion(previousSlot, nextSlot)
                RaiseColorChanged(False)
                InvalidateVisual()

            End Set
        End Property

        ''' <summary>
        ''' Gets the currently selected color.
        ''' </summary>
        Public ReadOnly Property ActiveColor As SKColor
            Get

                ' Resolved by the state from the active slot; the motion overlay takes its accent
                ' from this same value.
                Return _state.ActiveColor

            End Get
        End Property

        ''' <summary>
        ''' Gets or sets whether the apply-color toggle section is visible.
        ''' </summary>
        Public Property ShowApplyColorOption As Boolean
            Get

                Return _state.ShowApplyColorOption

            End Get

            Set(value As Boolean)

                If _state.ShowApplyColorOption = value Then Return

                _state.ShowApplyColorOption = value

                ' Hiding the option also unchecks the box and reports that through
                ' ApplyColorChanged, so the box is not left checked while hidden; showing the
                ' option again leaves it unchecked.
                If Not value AndAlso _state.ApplyColorChecked Then

                    _state.ApplyColorChecked = False
                    RaiseEvent ApplyColorChanged(Me, EventArgs.Empty)

                End If

                InvalidateVisual()

            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether apply-color is currently enabled.
        ''' </summary>
        Public Property ApplyColorChecked As Boolean
            Get

                Return _state.ApplyColorChecked

            End Get

            Set(value As Boolean)

                ' Checking the box while the option is hidden resolves to False; for example
                ' WithApplyColorChecked(True) followed by WithApplyColorOption(True) leaves it
                ' unchecked.
                Dim resolved = value AndAlso _state.ShowApplyColorOption
                If _state.ApplyColorChecked = resolved Then Return

                _state.ApplyColorChecked = resolved
                ' A toggle plays the value pulse at the marker, the same feedback as a color
                ' change.
                StartColorPickerValueMotion(DRAVOLIOMotionTokenId.ValueChange)
                RaiseEvent ApplyColorChanged(Me, EventArgs.Empty)
                InvalidateVisual()

            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the apply-color checkbox text.
        ''' </summary>
        Public Property ApplyColorText As String
            Get

                Return _state.ApplyColorText

            End Get

            Set(value As String)

                ' Nothing is stored as an empty string, so the state text is not left as Nothing
                ' by this setter.
                Dim nextText = If(value, String.Empty)
                ' Ordinal comparison means a change in letter case alone still counts as a change
                ' and redraws.
                If String.Equals(_state.ApplyColorText, nextText, StringComparison.Ordinal) Then Return

                _state.ApplyColorText = nextText
                InvalidateVisual()

            End Set
        End Property

        ''' <summary>
        ''' Applies both colors in one mutation and emits one change only when state actually changes.
        ''' </summary>
        Public Sub SetColors(ByVal primaryColor As SKColor, ByVal secondaryColor As SKColor, Optional ByVal activeSlot As DRAVOLIOColorPickerSlot? = Nothing)

            ' A missing activeSlot keeps the current slot; a supplied one is normalized the same
            ' way as in the ActiveSlot setter.
            Dim resolvedSlot = If(activeSlot.HasValue, NormalizeSlot(activeSlot.Value), _state.ActiveSlot)
            Dim previousSlot = _state.ActiveSlot
            ' Both checks compare against the state before any write, so the no-op test sees the
            ' old values.
            Dim colorsChanged = _state.PrimaryColor <> primaryColor OrElse _state.SecondaryColor <> secondaryColor
            Dim slotChanged = _state.ActiveSlot <> resolvedSlot
            ' When neither the colors nor the slot differ, there is no motion, no event and no
            ' redraw.
            If Not colorsChanged AndAlso Not slotChanged Then Return

            _state.PrimaryColor = primaryColor
            _state.SecondaryColor = secondaryColor
            _state.ActiveSlot = resolvedSlot
            ' Slot motion wins when both changed, and starting it also stops any value pulse, so
            ' one call yields one animation and one ColorChanged; for example swapping the colors
            ' while switching to Secondary plays only the arc.
            If slotChanged Then
                StartColorPickerSlotMotion(previousSlot, resolvedSlot)
            ElseIf colorsChanged Then
                StartColorPickerValueMotion(DRAVOLIOMotionTokenId.ValueChange)
            End If
            RaiseColorChanged(False)
            InvalidateVisual()

        End Sub

        ''' <summary>
        ''' Returns the picker layout size from the shared responsive surface resolver.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize

            ' Preferred size is the desired size from the intrinsic measurement under the
            ' control's current size intent; a missing context measures against unbounded space.
            Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).DesiredSize

        End Function

        ''' <summary>
        ''' Returns the picker minimum layout size from the shared responsive surface resolver.
        ''' </summary>
        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize

            ' Uses the same measurement as GetPreferredLayoutSize and takes its minimum, so the
            ' two sizes come from one resolver call shape.
            Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).MinSize

        End Function

#End Region

#Region "-------------------- Intrinsic Sizing --------------------"

        ''' <summary>
        ''' Measures the color picker surface geometry under the shared responsive resolver.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize

            ' Available size is taken from the context alone, because the empty size forces the
            ' fallback in ResolveAvailableSurfaceSize; the private explicit implementation is
            ' reachable only through this interface cast.
            Return DirectCast(Me, IMASSurfaceLayoutContract).MeasureSurfaceLayout(context, ResolveAvailableSurfaceSize(context), intent)

        End Function

        Private Function IMASSurfaceLayoutContract_MeasureSurfaceLayout(context As DRAVOLIOSizeContext, availableSize As SKSize, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASSurfaceLayoutContract.MeasureSurfaceLayout

            ' A null context is replaced by a default one built from availableSize, so the
            ' resolver always receives a context.
            Dim resolvedContext = EnsureSurfaceSizeContext(context, availableSize)
            ' The only state-dependent input here is whether the apply-color row is shown; every
            ' other characteristic is fixed.
            Dim characteristics = New DRAVOLIOSurfaceLayoutCharacteristics(
                False,
                False,
                _state.ShowApplyColorOption,
                0.0F,
                0.0F,
                Nothing,
                False,
                Nothing)

            Return DRAVOLIOSurfaceLayoutSizeResolver.Resolve(DRAVOLIOSurfaceLayoutKind.ColorPicker, resolvedContext, availableSize, intent, characteristics)

        End Function

        Private Shared Function EnsureSurfaceSizeContext(context As DRAVOLIOSizeContext, availableSize As SKSize) As DRAVOLIOSizeContext

            If context IsNot Nothing Then Return context

            ' Same defaults that CreateSizeContext uses for a missing layout context, but with the
            ' sanitized available size instead of unconditional infinity.
            Return New DRAVOLIOSizeContext(
                ResolveAvailableSurfaceSize(Nothing, availableSize),
                DRAVOLIOControlDensity.Default,
                1.0F,
                Nothing)

        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext

            If context Is Nothing Then
                ' Without a measure context, measurement runs against infinite space on both axes.
                Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
            End If

            ' The context converts itself using its own available size.
            Return context.ToSizeContext(context.AvailableSize)

        End Function

        Private Shared Function ResolveAvailableSurfaceSize(context As DRAVOLIOSizeContext) As SKSize

            ' Passing SKSize.Empty makes both axes fall back to the context, or to infinity when
            ' the context is Nothing.
            Return ResolveAvailableSurfaceSize(context, SKSize.Empty)

        End Function

        Private Shared Function ResolveAvailableSurfaceSize(context As DRAVOLIOSizeContext, availableSize As SKSize) As SKSize

            Dim width = availableSize.Width
            Dim height = availableSize.Height

            ' First pass: a NaN, zero, negative or negative-infinite axis takes the context's
            ' value for that axis, while positive infinity is kept as given.
            If Single.IsNaN(width) OrElse width <= 0.0F OrElse Single.IsNegativeInfinity(width) Then
                If context IsNot Nothing Then width = context.AvailableSize.Width
            End If
            If Single.IsNaN(height) OrElse height <= 0.0F OrElse Single.IsNegativeInfinity(height) Then
                If context IsNot Nothing Then height = context.AvailableSize.Height
            End If

            ' Second pass: an axis that is still unusable, including a bad value inherited from
            ' the context, becomes positive infinity, meaning unbounded. For example (0, 250) with
            ' a context of (400, NaN) gives (400, 250), and (0, 250) with no context gives
            ' (infinity, 250).
            If Single.IsNaN(width) OrElse width <= 0.0F OrElse Single.IsNegativeInfinity(width) Then width = Single.PositiveInfinity
            If Single.IsNaN(height) OrElse height <= 0.0F OrElse Single.IsNegativeInfinity(height) Then height = Single.PositiveInfinity

            Return New SKSize(width, height)

        End Function

#End Region

        ''' <summary>
        ''' Sets the local logical bounds used for pointer routing and standalone rendering.
        ''' </summary>
        Friend Function SetBounds(bounds As SKRect) As DRAVOLIOColorPicker

            SetLocalLayoutBoundsInternal(bounds)
            ' Returns the same instance so configuration calls can be chained.
            Return Me

        End Function

        ''' <summary>
        ''' Sets the local logical bounds used for pointer routing and standalone rendering.
        ''' </summary>
        Friend Function SetBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOColorPicker

            ' Converts position and size into the left, top, right and bottom edges SKRect
            ' expects; for example (10, 20, 100, 50) gives right 110 and bottom 70.
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
            Return Me

        End Function

        ''' <summary>
        ''' Sets the local logical bounds used for pointer routing and standalone rendering. Legacy fluent alias.
        ''' </summary>
        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOColorPicker

            Return SetBounds(bounds)

        End Function

        ''' <summary>
        ''' Sets the local logical bounds used for pointer routing and standalone rendering. Legacy fluent alias.
        ''' </summary>
        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOColorPicker

            Return SetBounds(x, y, width, height)

        End Function

        ''' <summary>
        ''' Sets the primary slot color.
        ''' </summary>
        Public Function WithPrimaryColor(color As SKColor) As DRAVOLIOColorPicker

            ' Goes through the property so the equality check, motion and ColorChanged apply
            ' exactly as with direct assignment.
            Me.PrimaryColor = color
            Return Me

        End Function

        ''' <summary>
        ''' Sets the secondary slot color.
        ''' </summary>
        Public Function WithSecondaryColor(color As SKColor) As DRAVOLIOColorPicker

            Me.SecondaryColor = color
            Return Me

        End Function

        ''' <summary>
        ''' Sets both slot colors together.
        ''' </summary>
        Public Function WithColors(primaryColor As SKColor, secondaryColor As SKColor) As DRAVOLIOColorPicker

            ' Uses SetColors so setting both colors raises one ColorChanged instead of two, and
            ' the active slot is left unchanged.
            SetColors(primaryColor, secondaryColor)
            Return Me

        End Function

        ''' <summary>
        ''' Chooses which slot is active by default.
        ''' </summary>
        Public Function WithActiveSlot(slot As DRAVOLIOColorPickerSlot) As DRAVOLIOColorPicker

            Me.ActiveSlot = slot
            Return Me

        End Function

        ''' <summary>
        ''' Makes the primary slot active.
        ''' </summary>
        Public Function UsePrimarySlot() As DRAVOLIOColorPicker

            Me.ActiveSlot = DRAVOLIOColorPickerSlot.Primary
            Return Me

        End Function

        ''' <summary>
        ''' Makes the secondary slot active.
        ''' </summary>
        Public Function UseSecondarySlot() As DRAVOLIOColorPicker

            Me.ActiveSlot = DRAVOLIOColorPickerSlot.Secondary
            Return Me

        End Function

        ''' <summary>
        ''' Enables or disables the apply-color option section.
        ''' </summary>
        Public Function WithApplyColorOption(enabled As Boolean) As DRAVOLIOColorPicker

            Me.ShowApplyColorOption = enabled
            Return Me

        End Function

        ''' <summary>
        ''' Sets the apply-color checkbox state.
        ''' </summary>
        Public Function WithApplyColorChecked(checkedValue As Boolean) As DRAVOLIOColorPicker

            Me.ApplyColorChecked = checkedValue
            Return Me

        End Function

        ''' <summary>
        ''' Sets the apply-color checkbox text.
        ''' </summary>
        Public Function WithApplyColorText(text As String) As DRAVOLIOColorPicker

            Me.ApplyColorText = text
            Return Me

        End Function

        ''' <summary>
        ''' Makes the color picker visible.
        ''' </summary>
        Public Function Show() As DRAVOLIOColorPicker

            Me.Visible = True
            Return Me

        End Function

        ''' <summary>
        ''' Hides the color picker.
        ''' </summary>
        Public Function Hide() As DRAVOLIOColorPicker

            Me.Visible = False
            Return Me

        End Function

        ''' <summary>
        ''' Sets visibility.
        ''' </summary>
        Public Function WithVisible(value As Boolean) As DRAVOLIOColorPicker

            Me.Visible = value
            Return Me

        End Function

        ''' <summary>
        ''' Enables pointer interaction.
        ''' </summary>
        Public Function Enable() As DRAVOLIOColorPicker

            ' Every pointer handler checks Enabled; disabling mid-drag ends the drag on the next
            ' move or release.
            Me.Enabled = True
            Return Me

        End Function

        ''' <summary>
        ''' Disables pointer interaction.
        ''' </summary>
        Public Function Disable() As DRAVOLIOColorPicker

            Me.Enabled = False
            Return Me

        End Function

        ''' <summary>
        ''' Sets enabled state.
        ''' </summary>
        Public Function WithEnabled(value As Boolean) As DRAVOLIOColorPicker

            Me.Enabled = value
            Return Me

        End Function

        ''' <summary>
        ''' Subscribes to color changes.
        ''' </summary>
        Public Function OnColorChanged(handler As EventHandler(Of DRAVOLIOColorPickerColorChangedEventArgs)) As DRAVOLIOColorPicker

            ' A null handler throws here, at subscription time.
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler Me.ColorChanged, handler
            Return Me

        End Function

        ''' <summary>
        ''' Subscribes to primary and secondary color changes.
        ''' </summary>
        Public Function OnColorChanged(handler As Action(Of SKColor, SKColor)) As DRAVOLIOColorPicker

            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            ' The handler is wrapped in a lambda, so this subscription cannot later be removed
            ' with RemoveHandler using the original delegate.
            AddHandler Me.ColorChanged,
            Sub(sender, e)

                handler.Invoke(e.PrimaryColor, e.SecondaryColor)

            End Sub
            Return Me

        End Function

        ''' <summary>
        ''' Subscribes to full color-change event args.
        ''' </summary>
        Public Function OnColorChanged(handler As Action(Of DRAVOLIOColorPickerColorChangedEventArgs)) As DRAVOLIOColorPicker

            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler Me.ColorChanged,
            Sub(sender, e)

                handler.Invoke(e)

            End Sub
            Return Me

        End Function

        ''' <summary>
        ''' Subscribes to apply-color checkbox state changes.
        ''' </summary>
        Public Function OnApplyColorChanged(handler As EventHandler) As DRAVOLIOColorPicker

            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler Me.ApplyColorChanged, handler
            Return Me

        End Function

        ''' <summary>
        ''' Subscribes to apply-color state changes.
        ''' </summary>
        Public Function OnApplyColorChanged(handler As Action(Of Boolean)) As DRAVOLIOColorPicker

            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler Me.ApplyColorChanged,
            Sub(sender, e)

                ' Reads the checked flag when the event fires; every raise of ApplyColorChanged
                ' comes after the state write, so the handler sees the new value.
                handler.Invoke(Me.ApplyColorChecked)

            End Sub
            Return Me

        End Function

        ''' <summary>
        ''' Subscribes to editing-start notifications.
        ''' </summary>
        Public Function OnEditingStarted(handler As EventHandler) As DRAVOLIOColorPicker

            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler Me.EditingStarted, handler
            Return Me

        End Function

        ''' <summary>
        ''' Subscribes to editing-started notifications.
        ''' </summary>
        Public Function OnEditingStarted(handler As Action(Of DRAVOLIOColorPicker)) As DRAVOLIOColorPicker

            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler Me.EditingStarted,
            Sub(sender, e)

                ' Passes the picker itself instead of the sender argument.
                handler.Invoke(Me)

            End Sub
            Return Me

        End Function

        ''' <summary>
        ''' Subscribes to editing-end notifications.
        ''' </summary>
        Public Function OnEditingEnded(handler As EventHandler) As DRAVOLIOColorPicker

            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler Me.EditingEnded, handler
            Return Me

        End Function

        ''' <summary>
        ''' Subscribes to editing-ended notifications.
        ''' </summary>
        Public Function OnEditingEnded(handler As Action(Of DRAVOLIOColorPicker)) As DRAVOLIOColorPicker

            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler Me.EditingEnded,
            Sub(sender, e)

                handler.Invoke(Me)

            End Sub
            Return Me

        End Function

        ''' <summary>
        ''' Draws the currently computed color picker layout.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)

            ' Once disposed, or without a canvas or theme context, nothing is drawn and the cached
            ' layout keeps its previous value.
            If _disposedLocal OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return

            ' Geometry is recomputed on each paint from the pixel bounds, the size intent and the
            ' apply-row visibility, then cached so the pointer handlers hit-test against what was
            ' last drawn.
            _lastLayout = _layout.Compute(ctx, pixelBounds, SizeIntent, _state.ShowApplyColorOption)
            _renderer.Render(canvas, ctx, pixelBounds, _lastLayout, _state, Enabled, _contract)
            ' The overlay is drawn after the renderer so the arc and pulse sit on top of the
            ' picker.
            DrawColorPickerMotionOverlay(canvas, ctx, _lastLayout, _state, Enabled)

        End Sub

        ''' <summary>
        ''' Starts editing, toggles apply-color, or activates a slot/hue handle.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean

            ' Only an enabled, undisposed control reacts, and only to the left button; returning
            ' False leaves the press unhandled.
            If _disposedLocal OrElse Not Enabled OrElse button <> CInt(MouseButtons.Left) Then Return False

            ' Hover and pressed areas both take the hit under the pointer, so the pressed visual
            ' matches the hovered region.
            _state.HoverArea = _controller.HitTest(_state, _lastLayout, ptPx)
            _state.PressedArea = _state.HoverArea

            ' The apply toggle is handled entirely here and never reaches the controller; the
            ' property setter enforces the hidden-option rule and raises ApplyColorChanged.
            If _state.HoverArea = DRAVOLIOColorPickerState.HitArea.ApplyToggle Then

                Me.ApplyColorChecked = Not Me.ApplyColorChecked
                InvalidateVisual()
                Return True

            End If

            ' Drag mode and slot are captured before BeginPointer so the changes it makes can be
            ' classified afterwards.
            Dim priorDrag = _state.ActiveDrag
            Dim priorSlot = _state.ActiveSlot
            Dim handled = _controller.BeginPointer(_state, _lastLayout, ptPx)
            If handled Then
                ' A drag that begins now plays the scrub pulse, raises EditingStarted and sends a
                ' live-preview ColorChanged. A drag already in progress only sends the live
                ' preview, and a press that just switched slots sends a committed ColorChanged.
                ' Slot changes made by the controller do not pass through the ActiveSlot setter,
                ' so no arc animation starts for them.
                If priorDrag = DRAVOLIOColorPickerState.DragMode.None AndAlso _state.ActiveDrag <> DRAVOLIOColorPickerState.DragMode.None Then
                    StartColorPickerValueMotion(DRAVOLIOMotionTokenId.ValueScrub)
                    RaiseEvent EditingStarted(Me, EventArgs.Empty)
                    RaiseColorChanged(True)
                ElseIf _state.ActiveDrag <> DRAVOLIOColorPickerState.DragMode.None Then
                    RaiseColorChanged(True)
                ElseIf priorSlot <> _state.ActiveSlot Then
                    RaiseColorChanged(False)
                End If
                InvalidateVisual()
            End If
            Return handled

        End Function

        ''' <summary>
        ''' Updates an active drag or the current hover target.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)

            If _disposedLocal Then Return

            ' When the control is disabled mid-drag, the next move ends the drag and reports it as
            ' a committed edit, so a started edit still receives its EditingEnded.
            If Not Enabled Then

                If _controller.EndPointer(_state) Then
                    RaiseEvent EditingEnded(Me, EventArgs.Empty)
                    RaiseColorChanged(False)
                    InvalidateVisual()
                End If

                Return

            End If

            ' While a drag is active, the controller moves the value and the move is reported as a
            ' live preview; hover tracking is skipped for that move.
            If _controller.MovePointer(_state, _lastLayout, ptPx) Then

                RaiseColorChanged(True)
                InvalidateVisual()
                Return

            End If

            Dim previousArea = _state.HoverArea
            Dim resolvedArea = _controller.HitTest(_state, _lastLayout, ptPx)

            ' Hover state is written and redrawn only when the hit area actually changes, so plain
            ' mouse movement does not invalidate on every move.
            If previousArea <> resolvedArea Then

                _state.HoverArea = resolvedArea
                _state.IsHover = resolvedArea <> DRAVOLIOColorPickerState.HitArea.None
                InvalidateVisual()

            End If

        End Sub

        ''' <summary>
        ''' Ends the active drag and raises editing-end when finished.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean

            If _disposedLocal OrElse button <> CInt(MouseButtons.Left) Then Return False

            ' Same cleanup as in OnMouseMove for a drag left open when the control was disabled;
            ' the release itself is reported as unhandled.
            If Not Enabled Then
                If _controller.EndPointer(_state) Then
                    RaiseEvent EditingEnded(Me, EventArgs.Empty)
                    RaiseColorChanged(False)
                    InvalidateVisual()
                End If
                Return False
            End If

            ' The drag mode is read before EndPointer ends it, so wasDragging reflects the gesture
            ' being released.
            Dim activeDrag = _state.ActiveDrag
            Dim wasDragging = activeDrag <> DRAVOLIOColorPickerState.DragMode.None
            Dim handled = _controller.EndPointer(_state)
            ' Hover is resolved again at the release point because the pointer may have left the
            ' area where the drag started.
            _state.HoverArea = _controller.HitTest(_state, _lastLayout, ptPx)
            _state.IsHover = _state.HoverArea <> DRAVOLIOColorPickerState.HitArea.None

            If handled Then

                ' Only a finished drag raises EditingEnded, followed by the committed ColorChanged
                ' that closes the series of live previews; a release that ended no drag just
                ' redraws.
                If wasDragging Then
                    RaiseEvent EditingEnded(Me, EventArgs.Empty)
                    RaiseColorChanged(False)
                End If
                InvalidateVisual()

            End If

            Return handled

        End Function

        ''' <summary>
        ''' Cancels an active drag after pointer-capture loss and raises editing-end when needed.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)

            If _disposedLocal Then Return

            ' Capture loss is handled like a release: a drag in progress is closed with
            ' EditingEnded and a committed ColorChanged.
            Dim wasDragging = _state.ActiveDrag <> DRAVOLIOColorPickerState.DragMode.None
            If _controller.EndPointer(_state) Then
                If wasDragging Then
                    RaiseEvent EditingEnded(Me, EventArgs.Empty)
                    RaiseColorChanged(False)
                End If
                InvalidateVisual()
            End If

        End Sub

        ''' <summary>
        ''' Clears hover and pressed selection state when no drag is active.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)

            If _disposedLocal Then Return

            ' Leaving always clears hover, but the pressed area survives while a drag is active,
            ' so a drag that goes outside the bounds keeps its pressed visual.
            Dim changed = _state.HoverArea <> DRAVOLIOColorPickerState.HitArea.None
            _state.HoverArea = DRAVOLIOColorPickerState.HitArea.None
            _state.IsHover = False

            If _state.ActiveDrag = DRAVOLIOColorPickerState.DragMode.None AndAlso _state.PressedArea <> DRAVOLIOColorPickerState.HitArea.None Then
                _state.PressedArea = DRAVOLIOColorPickerState.HitArea.None
                changed = True
            End If

            If changed Then InvalidateVisual()

        End Sub

        ''' <summary>
        ''' The color picker uses direct pointer interaction and does not accept keyboard focus.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean

            Return False

        End Function

        ''' <summary>
        ''' The color picker participates in pointer focus routing.
        ''' </summary>
        Protected Overrides Function WantsPointerFocus() As Boolean

            Return True

        End Function

        ''' <summary>
        ''' The color picker is not excluded from pointer routing.
        ''' </summary>
        Protected Overrides Function ExcludeFromPointerRouting() As Boolean

            Return False

        End Function

        ''' <summary>
        ''' Every value other than Secondary maps to Primary.
        ''' </summary>
        Private Shared Function NormalizeSlot(value As DRAVOLIOColorPickerSlot) As DRAVOLIOColorPickerSlot

            If value = DRAVOLIOColorPickerSlot.Secondary Then Return DRAVOLIOColorPickerSlot.Secondary
            Return DRAVOLIOColorPickerSlot.Primary

        End Function

        ''' <summary>
        ''' Emits the public color-changed event from the component source.
        ''' </summary>
        Private Sub RaiseColorChanged(isLivePreview As Boolean)

            ' The args are built from current state, so handlers see the colors and slot after the
            ' change; isLivePreview separates mid-drag updates from committed ones.
            RaiseEvent ColorChanged(Me, New DRAVOLIOColorPickerColorChangedEventArgs(_state.PrimaryColor, _state.SecondaryColor, _state.ActiveSlot, isLivePreview))

        End Sub

#Region "-------------------- Dispose --------------------"

        ''' <summary>
        ''' Releases renderer-owned hue geometry and stops event entry points from mutating disposed state.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)

            ' The local flag is set before any cleanup, so a repeated Dispose skips everything and
            ' the render and pointer entry points return early from here on.
            If Not _disposedLocal Then

                _disposedLocal = True

                ' Motion runners and the renderer are released only on explicit disposal, and a
                ' failure in either is swallowed so the base cleanup still runs.
                If disposing Then

                    Try
                        StopColorPickerMotion(True)
                        _renderer.Dispose()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
                    End Try

                End If

                ' Base disposal runs once, on both the explicit and the finalizing path.
                MyBase.Dispose(disposing)

            End If

        End Sub

#End Region

        ''' <summary>
        ''' Sets the shared size intent used by layout measurement and rendering.
        ''' </summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOColorPicker

            ' The stored intent feeds both the layout engine during Render and the intrinsic
            ' measurement.
            SetSize(sizeIntent)
            Return Me

        End Function

#Region "-------------------- Motion --------------------"


        Private Sub StartColorPickerSlotMotion(previousSlot As DRAVOLIOColorPickerSlot, nextSlot As DRAVOLIOColorPickerSlot)

            ' The value pulse is stopped with a reset so only the arc is drawn; the slot runner is
            ' stopped without a reset because from, to and progress are rewritten just below.
            StopColorPickerValueMotion(True)
            StopColorPickerSlotMotion(False)

            ' Equal slots leave nothing to animate, and clearing the flag hides any arc.
            If previousSlot = nextSlot Then
                _hasSlotMotion = False
                _slotMotionProgress = 1.0F
                Return
            End If

            _slotMotionFrom = NormalizeSlot(previousSlot)
            _slotMotionTo = NormalizeSlot(nextSlot)
            _slotMotionProgress = 0.0F
            _hasSlotMotion = True

            ' The plan runs from 0 to 1 with the selection-move token; when it says not to
            ' animate, completion runs at once and resets progress to 1, so no arc appears.
            Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.SelectionMove, 0.0F, 1.0F)
            If Not plan.ShouldAnimate Then
                CompleteColorPickerSlotMotionFrame(Nothing)
                Return
            End If

            ' The runner redraws and feeds frames into ApplyColorPickerSlotMotionFrame, then calls
            ' CompleteColorPickerSlotMotionFrame, which disposes it.
            _slotMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me, "DRAVOLIOColorPicker.ActiveSlot", plan, AddressOf InvalidateVisual, AddressOf ApplyColorPickerSlotMotionFrame, AddressOf CompleteColorPickerSlotMotionFrame, Nothing)
            _slotMotionRunner.Start()
        End Sub

        Private Sub StartColorPickerValueMotion(tokenId As DRAVOLIOMotionTokenId)

            ' Mirror of the slot case: the arc is stopped with a reset so the two overlays are not
            ' shown together.
            StopColorPickerSlotMotion(True)
            StopColorPickerValueMotion(False)

            _valueMotionProgress = 0.0F
            _hasValueMotion = True

            ' Any token other than ValueScrub falls back to ValueChange, so only these two timings
            ' are used.
            Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(If(tokenId = DRAVOLIOMotionTokenId.ValueScrub, DRAVOLIOMotionTokenId.ValueScrub, DRAVOLIOMotionTokenId.ValueChange), 0.0F, 1.0F)
            If Not plan.ShouldAnimate Then
                CompleteColorPickerValueMotionFrame(Nothing)
                Return
            End If

            _valueMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me, "DRAVOLIOColorPicker.ValueFeedback", plan, AddressOf InvalidateVisual, AddressOf ApplyColorPickerValueMotionFrame, AddressOf CompleteColorPickerValueMotionFrame, Nothing)
            _valueMotionRunner.Start()
        End Sub

        Private Sub ApplyColorPickerSlotMotionFrame(frame As DRAVOLIOMotionFrame)

            ' Frames without data are ignored, and the frame value is passed through ClampProgress
            ' before it drives the arc angle and alpha.
            If frame Is Nothing Then Return
            _slotMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            _hasSlotMotion = True
            InvalidateVisual()
        End Sub

        Private Sub ApplyColorPickerValueMotionFrame(frame As DRAVOLIOMotionFrame)

            If frame Is Nothing Then Return
            ' Same clamping as for the slot arc; the pulse radius and alpha are both derived from
            ' this progress.
            _valueMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            _hasValueMotion = True
            InvalidateVisual()
        End Sub

        Private Sub CompleteColorPickerSlotMotionFrame(frame As DRAVOLIOMotionFrame)

            ' Completion resets progress to 1 and clears the flag, which ends the overlay.
            StopColorPickerSlotMotion(True)
            InvalidateVisual()
        End Sub

        Private Sub CompleteColorPickerValueMotionFrame(frame As DRAVOLIOMotionFrame)

            StopColorPickerValueMotion(True)
            InvalidateVisual()
        End Sub

        Private Sub StopColorPickerSlotMotion(resetState As Boolean)

            ' The runner is disposed and dropped; resetState decides whether progress and flag are
            ' also cleared (True) or left for the caller to overwrite (False).
            If _slotMotionRunner IsNot Nothing Then
                _slotMotionRunner.Dispose()
                _slotMotionRunner = Nothing
            End If

            If resetState Then
                _slotMotionProgress = 1.0F
                _hasSlotMotion = False
            End If
        End Sub

        Private Sub StopColorPickerValueMotion(resetState As Boolean)

            If _valueMotionRunner IsNot Nothing Then
                _valueMotionRunner.Dispose()
                _valueMotionRunner = Nothing
            End If

            If resetState Then
                _valueMotionProgress = 1.0F
                _hasValueMotion = False
            End If
        End Sub

        ''' <summary>
        ''' Used on disposal to stop both animations at once.
        ''' </summary>
        Private Sub StopColorPickerMotion(resetState As Boolean)

            StopColorPickerSlotMotion(resetState)
            StopColorPickerValueMotion(resetState)
        End Sub

        Private Sub DrawColorPickerMotionOverlay(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, layout As DRAVOLIOColorPickerLayoutEngine.Layout, state As DRAVOLIOColorPickerState, isEnabled As Boolean)

            ' Without valid geometry, or while disabled, no motion feedback is drawn even if a
            ' runner is still ticking.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse state Is Nothing OrElse Not layout.IsValid Then Return
            If Not isEnabled Then Return

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            ' The accent is the active slot's color, so the feedback is tinted with the color
            ' being edited.
            Dim accent = ResolveColorPickerMotionAccent(ctx, state)

            If _hasSlotMotion Then
                DrawColorPickerSlotMotion(canvas, layout, dpi, accent)
            End If

            If _hasValueMotion Then
                DrawColorPickerValueMotion(canvas, layout, state, dpi, accent)
            End If
        End Sub


        Private Sub DrawColorPickerSlotMotion(canvas As SKCanvas, layout As DRAVOLIOColorPickerLayoutEngine.Layout, dpi As Single, accent As SKColor)

            ' Both arc ovals must be non-empty because the arc moves from one oval to the other
            ' halfway through.
            If canvas Is Nothing OrElse layout.PrimaryArcOvalRect.IsEmpty OrElse layout.SecondaryArcOvalRect.IsEmpty Then Return

            Dim progress = DRAVOLIOMotionSystem.ClampProgress(_slotMotionProgress)
            Dim fromAngle = ResolveColorPickerSlotStartAngle(_slotMotionFrom)
            Dim toAngle = ResolveColorPickerSlotStartAngle(_slotMotionTo)
            ' Linear interpolation of the start angle; going from Primary to Secondary at progress
            ' 0.25 gives 104 + (33 − 104) × 0.25 = 86.25 degrees.
            Dim angle = fromAngle + (toAngle - fromAngle) * progress
            ' Alpha fades from 150 to 0 as progress reaches 1, for example 75 at progress 0.5; at
            ' zero alpha nothing is drawn, which also covers the finished state.
            Dim alpha As Byte = MotionAlpha(150, progress)
            If alpha = 0 Then Return

            ' The oval depends only on progress, not on direction: the primary oval is used before
            ' the halfway point and the secondary oval from there on.
            Dim targetRect = If(progress < 0.5F, layout.PrimaryArcOvalRect, layout.SecondaryArcOvalRect)
            ' For a positive dpi this resolves to 3.4 × dpi, for example 3.4 at dpi 1 and 6.8 at
            ' dpi 2.
            Dim strokeWidth = Math.Max(2.0F * dpi, 3.4F * dpi)

            Using ringPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = strokeWidth,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeJoin = SKStrokeJoin.Round,
                .Color = accent.WithAlpha(alpha),
                .BlendMode = SKBlendMode.SrcOver
            }
                ' Draws a 43 degree arc from the interpolated angle; SkiaSharp measures angles in
                ' degrees, clockwise from the positive x axis.
                canvas.DrawArc(PixelSnap.SnapRectHalf(targetRect), angle, 43.0F, False, ringPaint)
            End Using
        End Sub


        Private Sub DrawColorPickerValueMotion(canvas As SKCanvas, layout As DRAVOLIOColorPickerLayoutEngine.Layout, state As DRAVOLIOColorPickerState, dpi As Single, accent As SKColor)

            ' SV rectangles of 2 units or less on either axis are skipped.
            If canvas Is Nothing OrElse state Is Nothing OrElse layout.SVRect.Width <= 2.0F OrElse layout.SVRect.Height <= 2.0F Then Return

            Dim progress = DRAVOLIOMotionSystem.ClampProgress(_valueMotionProgress)
            ' Pulse alpha starts at 118 and fades to 0 as progress reaches 1.
            Dim alpha As Byte = MotionAlpha(118, progress)
            If alpha = 0 Then Return

            Dim rect = PixelSnap.SnapRectHalf(layout.SVRect)
            Dim center As New SKPoint(rect.MidX, rect.MidY)
            Dim radius = Math.Min(rect.Width, rect.Height) * 0.5F
            ' Saturation maps left to right and value bottom to top, so value 1 sits on the top
            ' edge.
            Dim x = rect.Left + state.ActiveSaturation * rect.Width
            Dim y = rect.Top + (1.0F - state.ActiveValue) * rect.Height
            ' The marker is kept inside the inscribed circle less a 5 × dpi margin, and the radius
            ' is at least 1. Taking the snapped rect as 0,0 to 200,200 at dpi 1, the radius is 95
            ' and saturation 1, value 1 moves (200, 0) to about (167.2, 32.8).
            Dim point = ClampColorPickerPointToCircle(New SKPoint(x, y), center, Math.Max(1.0F, radius - 5.0F * dpi))
            ' For a positive dpi the first term is 6 × dpi, so the ring grows from 6 × dpi to 12 ×
            ' dpi over the animation, for example from 6 to 12 at dpi 1.
            Dim pulseRadius = Math.Max(6.0F * dpi, 5.0F * dpi) + 6.0F * dpi * progress
            ' Stroke is 1.5 × dpi but never thinner than 1.
            Dim strokeWidth = Math.Max(1.0F, 1.5F * dpi)

            Using ringPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = strokeWidth, .Color = accent.WithAlpha(alpha), .BlendMode = SKBlendMode.SrcOver}
                canvas.DrawCircle(point, pulseRadius, ringPaint)
            End Using
        End Sub

        Private Shared Function ResolveColorPickerSlotStartAngle(slot As DRAVOLIOColorPickerSlot) As Single

            ' Start angles in degrees for the arc over each slot; any slot other than Secondary
            ' uses the Primary angle.
            Return If(slot = DRAVOLIOColorPickerSlot.Secondary, 33.0F, 104.0F)
        End Function

        Private Shared Function ResolveColorPickerMotionAccent(ctx As DRAVOLIOThemeContext, state As DRAVOLIOColorPickerState) As SKColor

            ' Preference order is the active slot's color, then the theme's brand primary, then a
            ' fixed fallback color.
            If state IsNot Nothing Then Return state.ActiveColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            Return New SKColor(64, 132, 246)
        End Function

        Private Shared Function ClampColorPickerPointToCircle(point As SKPoint, center As SKPoint, radius As Single) As SKPoint

            Dim dx = point.X - center.X
            Dim dy = point.Y - center.Y
            Dim distance = CSng(Math.Sqrt(CDbl(dx * dx + dy * dy)))
            ' Points already inside are returned unchanged, and the small-distance guard also
            ' avoids dividing by zero at the center.
            If distance <= radius OrElse distance <= 0.0001F Then Return point
            ' Scales the offset from the center so the point lands on the circle while keeping its
            ' direction.
            Dim scale = radius / distance
            Return New SKPoint(center.X + dx * scale, center.Y + dy * scale)
        End Function

        Private Shared Function MotionAlpha(baseAlpha As Integer, progress As Single) As Byte

            ' Computes baseAlpha × (1 − progress), bounded to 0..255 and rounded to a byte; for
            ' example 118 at progress 0.25 gives 88.5, which Math.Round's default round-to-even
            ' turns into 88.
            Return CByte(Math.Round(Math.Max(0.0, Math.Min(255.0, baseAlpha * (1.0 - DRAVOLIOMotionSystem.ClampProgress(progress))))))
        End Function

#End Region

    End Class

End Namespace
