' Implements a two-part button on the shared control base. The main segment runs a primary command
' and raises Click, and the other segment opens a drop-down menu built from a builder delegate.
' Pointer and key input is hit-tested against segment rectangles from
' DRAVOLIOSplitButtonSegmentPolicy and updates hover, press and keyboard-segment flags, then goes
' to PerformClick or ShowMenu. Render reads those flags to draw both halves with the plain button
' renderer and a divider line. Context and snapped bounds captured during rendering and input feed
' the menu anchor and viewport helpers. Runtime services must be bound before any menu can open,
' because the popup service is built from their float runtime.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports SkiaSharp
Imports System.Windows.Forms

Namespace Components
Partial Public NotInheritable Class DRAVOLIOSplitButton
    Inherits DRAVOLIOControlBase
    Implements IMASTooltipProvider
    Implements IMASMenuTrigger
    Implements IMASControlRuntimeServicesConsumer
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract
    Implements IMASLayoutSemanticBoundsProvider

    ''' <summary>
    ''' Resolved once for the type when the class is first used.
    ''' </summary>
    Private Shared ReadOnly _splitContract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOSplitButton))

    ''' <summary>
    ''' Both segments draw through the plain button's render contract, so each half styles itself
    ''' like a standalone DRAVOLIOButton.
    ''' </summary>
    Private Shared ReadOnly _buttonRenderContract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOButton))

    ''' <summary>
    ''' Owned by this control and disposed in Dispose. The main and menu segments share this one
    ''' renderer.
    ''' </summary>
    Private ReadOnly _renderer As New DRAVOLIOButtonRenderer()

    Private _text As String = String.Empty
    Private _tooltip As String = String.Empty
    Private _intent As DRAVOLIOButtonIntent = DRAVOLIOButtonIntent.Default
    ''' <summary>
    ''' Runs on PerformClick before the Click event and receives this button.
    ''' </summary>
    Private _mainCommand As Action(Of DRAVOLIOSplitButton) = Nothing
    ''' <summary>
    ''' Called by the popup service to fill the menu each time it is shown. The WithAction,
    ''' WithSeparator and WithSubMenu helpers wrap it in a chain.
    ''' </summary>
    Private _menuBuilder As Action(Of DRAVOLIODropDownMenuBuilder) = Nothing
    ''' <summary>
    ''' Receives the trimmed id of a chosen menu item through InvokeMenuCommand.
    ''' </summary>
    Private _commandHandler As Action(Of String) = Nothing
    Private _drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing
    ''' <summary>
    ''' Optional alternate icon drawer. Render uses _drawIcon in its place when this is Nothing.
    ''' </summary>
    Private _drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing
    Private _iconPlacement As DRAVOLIOButtonIconPlacement = DRAVOLIOButtonIconPlacement.Left

    ''' <summary>
    ''' Pointer state per segment. Mouse handlers set these flags, and Render turns them into hover
    ''' and pressed visuals.
    ''' </summary>
    Private _hoverMain As Boolean
    Private _hoverMenu As Boolean
    Private _pressedMain As Boolean
    Private _pressedMenu As Boolean
    Private _isMenuOpen As Boolean
    ''' <summary>
    ''' The segment that keyboard focus rings and activation keys target. Mouse down moves it to the
    ''' clicked segment, ShowMenu moves it to Menu, and closing the menu returns it to Main.
    ''' </summary>
    Private _keyboardSegment As DRAVOLIOSplitButtonSegment = DRAVOLIOSplitButtonSegment.Main

    Private _pressPulseRunner As DRAVOLIOMotionTimelineRunner
    ''' <summary>
    ''' Segment drawn as pressed while the release pulse runs. None means no pulse.
    ''' </summary>
    Private _motionPressedSegment As DRAVOLIOSplitButtonSegment = DRAVOLIOSplitButtonSegment.None
    ''' <summary>
    ''' Snapped bounds from the last successful Render. GetMenuAnchorRectPx uses them as a fallback.
    ''' </summary>
    Private _lastPixelBounds As SKRect
    ''' <summary>
    ''' Context from the last Render or input event. ResolveThemeContext returns it before asking
    ''' the host.
    ''' </summary>
    Private _lastContext As DRAVOLIOThemeContext

    Private _runtimeServices As DRAVOLIOControlRuntimeServices
    Private _menuService As DropDownMenuPopupService
    ''' <summary>
    ''' The float runtime that _menuService was created for, used to detect a changed runtime.
    ''' </summary>
    Private _menuRuntime As DRAVOLIOFloatRuntime

    Public Event Click As EventHandler
    Public Event CommandChanged As EventHandler
    Public Event MenuOpening As EventHandler
    Public Event MenuClosed As EventHandler

    Public Sub New()
    End Sub

    Public Sub New(ByVal text As String)
        Me.New()
        Me.Text = text
    End Sub

    ''' <summary>
    ''' Leaves Text at its default when no text is passed, instead of normalizing Nothing.
    ''' </summary>
    Public Shared Function Create(Optional ByVal text As String = Nothing) As DRAVOLIOSplitButton
        Dim button As New DRAVOLIOSplitButton()
        If text IsNot Nothing Then
            button.Text = text
        End If
        Return button
    End Function

    Friend Shared Function [Default]() As DRAVOLIOSplitButton
        Return Create(Nothing)
    End Function

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            ' Text goes through the segment policy's normalizer before the ordinal comparison, so
            ' a value that normalizes to the current text causes no layout work.
            Dim normalized As String = DRAVOLIOSplitButtonSegmentPolicy.NormalizeText(value)
            If String.Equals(_text, normalized, StringComparison.Ordinal) Then
                Return
            End If

            _text = normalized
            ' The layout slot is invalidated because text width feeds ResolveDesiredSize.
            InvalidateLayoutSlotInternal()
            InvalidateVisual()
        End Set
    End Property

    Public Property Tooltip As String Implements IMASTooltipProvider.Tooltip
        Get
            Return _tooltip
        End Get
        Set(value As String)
            ' A tooltip change triggers no repaint or relayout, because the tooltip is not drawn
            ' by Render.
            Dim normalized As String = DRAVOLIOSplitButtonSegmentPolicy.NormalizeTooltip(value)
            If String.Equals(_tooltip, normalized, StringComparison.Ordinal) Then
                Return
            End If

            _tooltip = normalized
        End Set
    End Property

    Public Property Intent As DRAVOLIOButtonIntent
        Get
            Return _intent
        End Get
        Set(value As DRAVOLIOButtonIntent)
            ' An intent change affects only colours, so it repaints without a relayout.
            Dim normalized As DRAVOLIOButtonIntent = DRAVOLIOSplitButtonSegmentPolicy.NormalizeIntent(value)
            If _intent = normalized Then
                Return
            End If

            _intent = normalized
            InvalidateVisual()
        End Set
    End Property

    Public Property MainCommand As Action(Of DRAVOLIOSplitButton)
        Get
            Return _mainCommand
        End Get
        Set(value As Action(Of DRAVOLIOSplitButton))
            ' Delegates are compared by reference, so assigning the same instance again raises no
            ' CommandChanged event.
            If ReferenceEquals(_mainCommand, value) Then
                Return
            End If

            _mainCommand = value
            RaiseEvent CommandChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Public Property MenuBuilder As Action(Of DRAVOLIODropDownMenuBuilder) Implements IMASMenuTrigger.MenuBuilder
        Get
            Return _menuBuilder
        End Get
        Set(value As Action(Of DRAVOLIODropDownMenuBuilder))
            If ReferenceEquals(_menuBuilder, value) Then
                Return
            End If

            ' A popup that is already open is closed before the builder is replaced, so it cannot
            ' keep showing items from the old builder.
            If IsMenuOpen Then
                CloseMenu()
            End If

            _menuBuilder = value
            InvalidateVisual()
        End Set
    End Property

    Public Property CommandHandler As Action(Of String) Implements IMASMenuTrigger.CommandHandler
        Get
            Return _commandHandler
        End Get
        Set(value As Action(Of String))
            If ReferenceEquals(_commandHandler, value) Then
                Return
            End If

            _commandHandler = value
        End Set
    End Property

    ''' <summary>
    ''' True only when the button's own flag is set and the cached service also reports an open
    ''' popup. A flag left set after the service dropped its popup therefore does not count.
    ''' </summary>
    Public ReadOnly Property IsMenuOpen As Boolean
        Get
            Return _isMenuOpen AndAlso _menuService IsNot Nothing AndAlso _menuService.IsOpen
        End Get
    End Property

    Public ReadOnly Property HasIcon As Boolean
        Get
            ' Either drawer counts as an icon, and the 26 px icon allowance in ResolveDesiredSize
            ' follows this value.
            Return _drawIcon IsNot Nothing OrElse _drawIconEmphasis IsNot Nothing
        End Get
    End Property

    Public Property IconPlacement As DRAVOLIOButtonIconPlacement
        Get
            Return _iconPlacement
        End Get
        Set(value As DRAVOLIOButtonIconPlacement)
            Dim normalized As DRAVOLIOButtonIconPlacement = DRAVOLIOSplitButtonSegmentPolicy.NormalizeIconPlacement(value)
            If _iconPlacement = normalized Then
                Return
            End If

            _iconPlacement = normalized
            InvalidateLayoutSlotInternal()
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' A disabled or hidden button ignores the call. The main command and the Click event sit in
    ''' separate guards, so a throwing command still lets Click fire. A repaint follows either way.
    ''' </summary>
    Public Sub PerformClick()
        If Not CanActivate() Then
            Return
        End If

        If _mainCommand IsNot Nothing Then
            Try
                _mainCommand.Invoke(Me)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOSplitButton.MainCommand", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(PerformClick))
            End Try
        End If

        Try
            RaiseEvent Click(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOSplitButton.Click", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(PerformClick))
        End Try

        InvalidateVisual()
    End Sub

    Public Function CanActivate() As Boolean
        Return DRAVOLIOSplitButtonSegmentPolicy.CanActivate(Enabled, Visible)
    End Function

    ''' <summary>
    ''' There is no equality check, so every call relayouts and repaints. Passing Nothing for
    ''' drawIcon while giving an emphasis drawer still leaves HasIcon True.
    ''' </summary>
    Public Sub SetIcon(ByVal drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor),
                       Optional ByVal drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing)
        _drawIcon = drawIcon
        _drawIconEmphasis = drawIconEmphasis
        InvalidateLayoutSlotInternal()
        InvalidateVisual()
    End Sub

    Public Sub ClearIcon()
        ' Skips layout and repaint work when there is no icon to remove.
        If _drawIcon Is Nothing AndAlso _drawIconEmphasis Is Nothing Then
            Return
        End If

        _drawIcon = Nothing
        _drawIconEmphasis = Nothing
        InvalidateLayoutSlotInternal()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Works as a toggle: if the service already has a popup open, the popup is closed instead. The
    ''' method returns early when the button is disabled or hidden, has no builder, has no float
    ''' runtime, or has an anchor 1 px or smaller.
    ''' </summary>
    Public Sub ShowMenu() Implements IMASMenuTrigger.ShowMenu
        If Not Enabled OrElse Not Visible OrElse MenuBuilder Is Nothing Then
            Return
        End If

        ' The Menu segment becomes the keyboard target before any early return below, so the focus
        ' ring moves even when the popup cannot open.
        _keyboardSegment = DRAVOLIOSplitButtonSegment.Menu
        Dim service As DropDownMenuPopupService = EnsureMenuService()
        If service Is Nothing Then
            Return
        End If

        If service.IsOpen Then
            CloseMenu()
            Return
        End If

        ' The anchor comes from a fallback chain: layout anchor, then last rendered bounds, then
        ' freshly computed bounds. The menu opens only when the result is larger than 1 px in both
        ' directions.
        Dim anchorBounds As SKRect = GetMenuAnchorRectPx()
        If anchorBounds.IsEmpty OrElse anchorBounds.Width <= 1.0F OrElse anchorBounds.Height <= 1.0F Then
            Return
        End If

        ' MenuOpening is raised before Show and before the flag is set. Handlers can therefore
        ' change MenuBuilder, and Show receives the new value through the property.
        Try
            RaiseEvent MenuOpening(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOSplitButton.MenuOpening", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(ShowMenu))
        End Try

        Try
            ' The flag is set before Show and reverted when the service does not report an open
            ' popup afterwards or when Show throws, so IsMenuOpen never stays True for a popup
            ' that failed to appear.
            _isMenuOpen = True
            service.Show(anchorBounds, MenuBuilder, AddressOf InvokeMenuCommand, Nothing)
            If Not service.IsOpen Then
                _isMenuOpen = False
            End If
            InvalidateVisual()
        Catch ex As Exception
            _isMenuOpen = False
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSplitButton.ShowMenu", "ShowMenu")
            InvalidateVisual()
        End Try
    End Sub

    ''' <summary>
    ''' OnMenuClosedInternal runs in Finally, so the state is reset even if the service throws. If
    ''' the service raises its Closed event during Close, that handler clears the flag first and the
    ''' Finally call then raises no second MenuClosed.
    ''' </summary>
    Public Sub CloseMenu() Implements IMASMenuTrigger.CloseMenu
        If _menuService Is Nothing Then
            Return
        End If

        Try
            _menuService.Close()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSplitButton.CloseMenu", "CloseMenu")
        Finally
            OnMenuClosedInternal()
        End Try
    End Sub

    ''' <summary>
    ''' Example: if the layout system has no anchor yet (width 0) but the button was painted at (10,
    ''' 20, 150, 62), the painted rect is returned. Before the first paint, the rect is computed
    ''' from the current theme context.
    ''' </summary>
    Public Function GetMenuAnchorRectPx() As SKRect Implements IMASMenuTrigger.GetMenuAnchorRectPx
        Dim dpi As Single = ResolveDpi()
        Dim anchorBounds As SKRect = GetLayoutFloatAnchorBoundsPxInternal(dpi)
        If anchorBounds.Width > 1.0F AndAlso anchorBounds.Height > 1.0F Then
            Return anchorBounds
        End If

        If _lastPixelBounds.Width > 1.0F AndAlso _lastPixelBounds.Height > 1.0F Then
            Return _lastPixelBounds
        End If

        Return GetPixelBoundsSafe()
    End Function

    Public Function WithText(ByVal value As String) As DRAVOLIOSplitButton
        Text = value
        Return Me
    End Function

    Public Function WithTooltip(ByVal value As String) As DRAVOLIOSplitButton
        Tooltip = value
        Return Me
    End Function

    Public Function WithIntent(ByVal value As DRAVOLIOButtonIntent) As DRAVOLIOSplitButton
        Intent = value
        Return Me
    End Function

    Public Function WithPrimaryCommand(ByVal action As Action(Of DRAVOLIOSplitButton)) As DRAVOLIOSplitButton
        MainCommand = action
        Return Me
    End Function

    Public Function WithMenu(ByVal buildMenu As Action(Of DRAVOLIODropDownMenuBuilder)) As DRAVOLIOSplitButton
        MenuBuilder = buildMenu
        Return Me
    End Function

    Public Function OnCommand(ByVal commandHandler As Action(Of String)) As DRAVOLIOSplitButton
        Me.CommandHandler = commandHandler
        Return Me
    End Function

    ''' <summary>
    ''' Each call wraps the current builder in a new one that runs the old builder first and then
    ''' appends this item. For example, WithAction("A", "a").WithSeparator().WithAction("B", "b")
    ''' builds A, a separator, then B. Because the chain goes through the MenuBuilder property, a
    ''' menu that is open is closed.
    ''' </summary>
    Public Function WithAction(ByVal text As String,
                               ByVal commandId As String,
                               Optional ByVal handler As Action = Nothing,
                               Optional ByVal enabled As Boolean = True,
                               Optional ByVal shortcutText As String = "",
                               Optional ByVal intent As DRAVOLIODropDownMenuItemIntent = DRAVOLIODropDownMenuItemIntent.Default) As DRAVOLIOSplitButton
        Dim previous As Action(Of DRAVOLIODropDownMenuBuilder) = MenuBuilder
        MenuBuilder = Sub(menu)
                          previous?.Invoke(menu)
                          menu.AddAction(text, commandId, handler, enabled, shortcutText, intent)
                      End Sub
        Return Me
    End Function

    ''' <summary>
    ''' Appends a separator after whatever the current builder adds, keeping earlier items in order.
    ''' </summary>
    Public Function WithSeparator() As DRAVOLIOSplitButton
        Dim previous As Action(Of DRAVOLIODropDownMenuBuilder) = MenuBuilder
        MenuBuilder = Sub(menu)
                          previous?.Invoke(menu)
                          menu.AddSeparator()
                      End Sub
        Return Me
    End Function

    ''' <summary>
    ''' Appends a submenu entry whose items are filled by configure each time the menu is built.
    ''' </summary>
    Public Function WithSubMenu(ByVal text As String,
                                ByVal configure As Action(Of DRAVOLIODropDownMenuBuilder),
                                Optional ByVal enabled As Boolean = True) As DRAVOLIOSplitButton
        Dim previous As Action(Of DRAVOLIODropDownMenuBuilder) = MenuBuilder
        MenuBuilder = Sub(menu)
                          previous?.Invoke(menu)
                          menu.AddSubMenu(text, configure, enabled)
                      End Sub
        Return Me
    End Function

    Public Function WithIcon(ByVal drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor),
                             Optional ByVal drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing) As DRAVOLIOSplitButton
        SetIcon(drawIcon, drawIconEmphasis)
        Return Me
    End Function

    Public Function WithoutIcon() As DRAVOLIOSplitButton
        ClearIcon()
        Return Me
    End Function

    Public Function WithIconPlacement(ByVal value As DRAVOLIOButtonIconPlacement) As DRAVOLIOSplitButton
        IconPlacement = value
        Return Me
    End Function

    Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOSplitButton
        SetSize(sizeIntent)
        Return Me
    End Function

    ''' <summary>
    ''' Sets the local layout bounds directly and returns the button, so calls can be chained.
    ''' </summary>
    Friend Function SetBounds(ByVal bounds As SKRect) As DRAVOLIOSplitButton
        SetLocalLayoutBoundsInternal(bounds)
        Return Me
    End Function

    Friend Function WithBounds(ByVal bounds As SKRect) As DRAVOLIOSplitButton
        Return SetBounds(bounds)
    End Function

    ''' <summary>
    ''' Rebinding to the same services object does nothing. A different object first closes any open
    ''' popup through the old service, then drops the cached service and runtime, so the next
    ''' ShowMenu builds a service on the new float runtime.
    ''' </summary>
    Friend Sub BindControlRuntimeServices(ByVal services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
        If ReferenceEquals(_runtimeServices, services) Then
            Return
        End If

        CloseMenu()
        _runtimeServices = services
        _menuService = Nothing
        _menuRuntime = Nothing
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Preferred and minimum sizes both come from one intrinsic measurement, using the control's
    ''' current SizeIntent.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    ''' <summary>
    ''' The text is measured in the button text style with unbounded width. ResolveDesiredSize adds
    ''' icon and padding allowances to that measurement, with a floor of 92 by 35.7. The resolver
    ''' then combines these with the size intent, the inset of 14 and 36, and overflow insets for
    ''' visuals and touch hit areas.
    ''' </summary>
    Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim textMeasure As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.Measure(
            sizeContext.IntegrationContext,
            If(_text, String.Empty),
            DRAVOLIOTextStyle.Button,
            Single.PositiveInfinity,
            False)
        Dim desiredSize As SKSize = ResolveDesiredSize(textMeasure.Size)
        Dim minimumSize As New SKSize(92.0F, 35.7F)

        Return DRAVOLIOSizeResolver.FromMeasured(
            desiredSize,
            minimumSize,
            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
            DRAVOLIOSize.Normalize(intent),
            sizeContext,
            False,
            False,
            New DRAVOLIOLayoutInset(14.0F, 0.0F, 36.0F, 0.0F),
            DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset,
            DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desiredSize, sizeContext.Density),
            False)
    End Function

    ''' <summary>
    ''' Uses the standard interactive-surface semantic bounds from the default slot. The outer
    ''' bounds and the size result are not consulted.
    ''' </summary>
    Friend Function ResolveLayoutSemanticBounds(ByVal outerBounds As SKRect,
                                                ByVal sizeResult As DRAVOLIOSizeResult,
                                                ByVal defaultSlot As DRAVOLIOLayoutSlot) As DRAVOLIOLayoutSemanticBounds Implements IMASLayoutSemanticBoundsProvider.ResolveLayoutSemanticBounds
        Return DRAVOLIOLayoutSemanticBoundsPolicy.ForInteractiveControlSurface(defaultSlot)
    End Function

    ''' <summary>
    ''' Width is the text width plus 26 for an icon, plus 28 and 36, with a floor of 132. Height is
    ''' the text height plus 9.8, with a floor of 42. Example: text 60 by 16 with an icon gives 60 +
    ''' 26 + 28 + 36 = 150 wide and max(42, 25.8) = 42 tall. Negative measurements are first clamped
    ''' to zero.
    ''' </summary>
    Private Function ResolveDesiredSize(ByVal measuredTextSize As SKSize) As SKSize
        Dim measuredTextWidth As Single = Math.Max(0.0F, measuredTextSize.Width)
        Dim measuredTextHeight As Single = Math.Max(0.0F, measuredTextSize.Height)
        Dim iconWidth As Single = If(HasIcon, 26.0F, 0.0F)
        Dim desiredWidth As Single = Math.Max(132.0F, measuredTextWidth + iconWidth + 28.0F + 36.0F)
        Dim desiredHeight As Single = Math.Max(42.0F, measuredTextHeight + Math.Max(8.0F, 9.8F))

        ' The floors applied above are already at least 92 by 35.7, the same minimum passed to the
        ' size resolver.
        Return New SKSize(
            Math.Max(desiredWidth, 92.0F),
            Math.Max(desiredHeight, 35.7F))
    End Function

    ''' <summary>
    ''' A missing layout context falls back to the metrics' default size context.
    ''' </summary>
    Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        End If

        Return context.ToSizeContext()
    End Function

    ''' <summary>
    ''' Paints nothing for a missing canvas or context, for bounds of 1 px or less, or for segment
    ''' rects where either half is 1 px wide or less. When the bounds are valid, the context and
    ''' snapped bounds are stored for the menu anchor and viewport helpers.
    ''' </summary>
    Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing Then
            Return
        End If

        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
            Return
        End If

        _lastContext = ctx
        _lastPixelBounds = PixelSnap.SnapRectHalf(pixelBounds)

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        ' The policy splits the snapped bounds into main and menu rects, taking DPI and
        ' right-to-left culture into account. HitTestSplit asks the same policy, so hit areas
        ' match what is drawn.
        Dim rects As DRAVOLIOSplitButtonSegmentRects = DRAVOLIOSplitButtonSegmentPolicy.ResolveSegmentRects(_lastPixelBounds, dpi, IsRightToLeft())
        If rects.Main.Width <= 1.0F OrElse rects.Menu.Width <= 1.0F Then
            Return
        End If

        ' The main half counts as pressed while the mouse holds it down or while the release pulse
        ' targets it. It shows focus only when the keyboard target is Main.
        Dim mainState As DRAVOLIOButtonState = DRAVOLIOButtonState.CreateDefault(CanActivate())
        mainState.IsHovered = _hoverMain
        mainState.IsPressed = _pressedMain OrElse _motionPressedSegment = DRAVOLIOSplitButtonSegment.Main
        mainState.IsFocused = HasKeyboardFocus AndAlso _keyboardSegment = DRAVOLIOSplitButtonSegment.Main

        Dim menuState As DRAVOLIOButtonState = DRAVOLIOButtonState.CreateDefault(CanActivate())
        ' An open menu keeps the menu half drawn as hovered and focused even when the pointer is
        ' elsewhere.
        menuState.IsHovered = _hoverMenu OrElse IsMenuOpen
        menuState.IsPressed = _pressedMenu OrElse _motionPressedSegment = DRAVOLIOSplitButtonSegment.Menu
        menuState.IsFocused = (HasKeyboardFocus AndAlso _keyboardSegment = DRAVOLIOSplitButtonSegment.Menu) OrElse IsMenuOpen

        ' The main half draws the text and user icon, using the emphasis drawer or else the plain
        ' drawer as the second icon.
        _renderer.RenderSingle(
            canvas,
            ctx,
            rects.Main,
            dpi,
            New DRAVOLIOButtonSpec(_text, DRAVOLIOButtonPersonality.DRAVOLIO, _intent, False, False, CanActivate()),
            mainState,
            _buttonRenderContract,
            _drawIcon,
            If(_drawIconEmphasis, _drawIcon),
            _iconPlacement)

        ' The menu half has no text. It draws the chevron for both icon slots and passes
        ' IsMenuOpen in the spec.
        _renderer.RenderSingle(
            canvas,
            ctx,
            rects.Menu,
            dpi,
            New DRAVOLIOButtonSpec(String.Empty, DRAVOLIOButtonPersonality.DRAVOLIO, _intent, False, IsMenuOpen, CanActivate()),
            menuState,
            _buttonRenderContract,
            AddressOf DrawChevronIcon,
            AddressOf DrawChevronIcon,
            DRAVOLIOButtonIconPlacement.Left)

        ' The divider is drawn last so it sits on top of both segment backgrounds.
        DrawSegmentDivider(canvas, ctx, rects, dpi)
    End Sub

    Private Sub DrawSegmentDivider(ByVal canvas As SKCanvas,
                                   ByVal ctx As DRAVOLIOThemeContext,
                                   ByVal rects As DRAVOLIOSplitButtonSegmentRects,
                                   ByVal dpi As Single)
        If canvas Is Nothing OrElse ctx Is Nothing Then
            Return
        End If

        ' Uses the theme's muted text colour at alpha 75, or translucent gray at alpha 70 when the
        ' theme has no text colours.
        Dim textTheme As IMASTextColorTheme = ctx.TextColorTheme
        Dim dividerColor As SKColor = If(textTheme Is Nothing,
                                         SKColors.Gray.WithAlpha(CByte(70)),
                                         textTheme.MutedText.WithAlpha(CByte(75)))

        Using paint As New SKPaint()
            paint.IsAntialias = True
            paint.Style = SKPaintStyle.Stroke
            ' Stroke is 1 px scaled by DPI and never thinner than 1 px.
            paint.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
            paint.Color = dividerColor

            ' A vertical line on the menu rect's left edge, inset 6 px times DPI from its top and
            ' bottom.
            canvas.DrawLine(
                rects.Menu.Left,
                rects.Menu.Top + (6.0F * dpi),
                rects.Menu.Left,
                rects.Menu.Bottom - (6.0F * dpi),
                paint)
        End Using
    End Sub

    ''' <summary>
    ''' Draws a downward V centred in the icon rect and shifted 1 px times DPI down. Example at DPI
    ''' 1 with a 40 by 36 rect: the half-width is max(4, 6.4) = 6.4 and the half-height is max(2.5,
    ''' 3.24) = 3.24. The two strokes meet at the bottom centre. Rects of 1 px or less draw nothing.
    ''' </summary>
    Private Sub DrawChevronIcon(ByVal canvas As SKCanvas,
                                ByVal bounds As SKRect,
                                ByVal dpi As Single,
                                ByVal color As SKColor)
        If canvas Is Nothing OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
            Return
        End If

        dpi = PixelSnap.SafeDpi(dpi)
        Dim centerX As Single = bounds.MidX
        Dim centerY As Single = bounds.MidY + (1.0F * dpi)
        Dim halfWidth As Single = Math.Max(4.0F * dpi, bounds.Width * 0.16F)
        Dim halfHeight As Single = Math.Max(2.5F * dpi, bounds.Height * 0.09F)

        Using paint As New SKPaint()
            paint.IsAntialias = True
            paint.Style = SKPaintStyle.Stroke
            paint.StrokeWidth = Math.Max(1.6F, 1.6F * dpi)
            paint.StrokeCap = SKStrokeCap.Round
            paint.Color = color

            canvas.DrawLine(centerX - halfWidth, centerY - halfHeight, centerX, centerY + halfHeight, paint)
            canvas.DrawLine(centerX, centerY + halfHeight, centerX + halfWidth, centerY - halfHeight, paint)
        End Using
    End Sub

    ''' <summary>
    ''' Both hover flags are recomputed from a hit test. A repaint happens only when either flag
    ''' changes, so moving within a segment causes no redraw.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint)
        _lastContext = ctx

        Dim segment As DRAVOLIOSplitButtonSegment = HitTestSplit(ctx, ptPx)
        Dim previousMain As Boolean = _hoverMain
        Dim previousMenu As Boolean = _hoverMenu
        _hoverMain = segment = DRAVOLIOSplitButtonSegment.Main
        _hoverMenu = segment = DRAVOLIOSplitButtonSegment.Menu
        If previousMain <> _hoverMain OrElse previousMenu <> _hoverMenu Then
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Only the left button is handled, and only on an enabled, visible button over one of the
    ''' segments. The press moves focus and the keyboard target to that segment. Returning True
    ''' claims the gesture so the matching mouse up arrives here.
    ''' </summary>
    Protected Overrides Function OnMouseDown(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
        If button <> CInt(MouseButtons.Left) Then
            Return False
        End If

        If Not CanActivate() Then
            Return False
        End If

        _lastContext = ctx
        Dim segment As DRAVOLIOSplitButtonSegment = HitTestSplit(ctx, ptPx)
        If segment = DRAVOLIOSplitButtonSegment.None Then
            Return False
        End If

        RequestFocus()
        _keyboardSegment = segment
        _pressedMain = segment = DRAVOLIOSplitButtonSegment.Main
        _pressedMenu = segment = DRAVOLIOSplitButtonSegment.Menu
        InvalidateVisual()
        Return True
    End Function

    ''' <summary>
    ''' The press flags are captured and cleared before the action. Release over the pressed segment
    ''' pulses it and then clicks the main half or opens the menu. Release anywhere else cancels
    ''' without an action but still returns True, because this control owned the press.
    ''' </summary>
    Protected Overrides Function OnMouseUp(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
        If button <> CInt(MouseButtons.Left) Then
            Return False
        End If

        If Not _pressedMain AndAlso Not _pressedMenu Then
            Return False
        End If

        _lastContext = ctx
        Dim wasPressedMain As Boolean = _pressedMain
        Dim wasPressedMenu As Boolean = _pressedMenu
        Dim segment As DRAVOLIOSplitButtonSegment = HitTestSplit(ctx, ptPx)
        _pressedMain = False
        _pressedMenu = False
        InvalidateVisual()

        If wasPressedMain AndAlso segment = DRAVOLIOSplitButtonSegment.Main Then
            PulsePressReleaseMotion(DRAVOLIOSplitButtonSegment.Main)
            PerformClick()
            Return True
        End If

        If wasPressedMenu AndAlso segment = DRAVOLIOSplitButtonSegment.Menu Then
            PulsePressReleaseMotion(DRAVOLIOSplitButtonSegment.Menu)
            ShowMenu()
            Return True
        End If

        Return True
    End Function

    ''' <summary>
    ''' Clears hover and press, so a press dragged out and released elsewhere does nothing. A pulse
    ''' already running is left to finish.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave(ByVal ctx As DRAVOLIOThemeContext)
        If Not _hoverMain AndAlso Not _hoverMenu AndAlso Not _pressedMain AndAlso Not _pressedMenu Then
            Return
        End If

        _hoverMain = False
        _hoverMenu = False
        _pressedMain = False
        _pressedMenu = False
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' A cancelled gesture clears all pointer state and any running pulse.
    ''' </summary>
    Protected Overrides Sub OnMouseCancel(ByVal ctx As DRAVOLIOThemeContext)
        ResetPointerState()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Losing host focus also drops the pointer state, so no segment stays hovered or pressed.
    ''' </summary>
    Protected Overrides Sub OnHostLostFocus(ByVal ctx As DRAVOLIOThemeContext)
        ResetPointerState()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Key handling order is Left/Right segment moves, primary activation, menu activation, then
    ''' Escape. A Left/Right key that leaves the target unchanged falls through to the later checks.
    ''' </summary>
    Protected Overrides Function OnKeyDown(ByVal ctx As DRAVOLIOThemeContext, ByVal keyCode As Keys) As Boolean
        If Not CanActivate() Then
            Return False
        End If

        _lastContext = ctx
        If keyCode = Keys.Left OrElse keyCode = Keys.Right Then
            ' The policy turns the arrow key into a segment, with reading direction taken into
            ' account.
            Dim nextSegment As DRAVOLIOSplitButtonSegment = DRAVOLIOSplitButtonSegmentPolicy.ResolveKeyboardSegment(_keyboardSegment, keyCode, IsRightToLeft())
            If nextSegment <> _keyboardSegment Then
                _keyboardSegment = nextSegment
                RequestFocus()
                InvalidateVisual()
                Return True
            End If
        End If

        ' The primary activation key acts on the current keyboard target: the menu segment opens
        ' the menu, and any other segment clicks.
        If DRAVOLIOSplitButtonSegmentPolicy.IsPrimaryActivationKey(keyCode) Then
            RequestFocus()
            If _keyboardSegment = DRAVOLIOSplitButtonSegment.Menu Then
                PulsePressReleaseMotion(DRAVOLIOSplitButtonSegment.Menu)
                ShowMenu()
            Else
                PulsePressReleaseMotion(DRAVOLIOSplitButtonSegment.Main)
                PerformClick()
            End If
            Return True
        End If

        ' The menu activation key always targets and opens the menu, whatever segment was
        ' selected.
        If DRAVOLIOSplitButtonSegmentPolicy.IsMenuActivationKey(keyCode) Then
            RequestFocus()
            _keyboardSegment = DRAVOLIOSplitButtonSegment.Menu
            PulsePressReleaseMotion(DRAVOLIOSplitButtonSegment.Menu)
            ShowMenu()
            Return True
        End If

        ' Escape is consumed only while a menu is open. Otherwise it returns False and other
        ' handlers can see it.
        If keyCode = Keys.Escape AndAlso IsMenuOpen Then
            CloseMenu()
            Return True
        End If

        Return False
    End Function

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return Visible AndAlso Enabled
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return Visible AndAlso Enabled
    End Function

    ''' <summary>
    ''' Returns None when there is no context. Otherwise it uses the same policy as Render with the
    ''' current pixel bounds, so hits line up with the drawn halves.
    ''' </summary>
    Private Function HitTestSplit(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint) As DRAVOLIOSplitButtonSegment
        If ctx Is Nothing Then
            Return DRAVOLIOSplitButtonSegment.None
        End If

        Return DRAVOLIOSplitButtonSegmentPolicy.HitTest(GetPixelBounds(ctx), ptPx, PixelSnap.SafeDpi(ctx.Dpi), IsRightToLeft())
    End Function

    ''' <summary>
    ''' Reading direction comes from the culture through the segment policy, not from any
    ''' per-control setting.
    ''' </summary>
    Private Shared Function IsRightToLeft() As Boolean
        Return DRAVOLIOSplitButtonSegmentPolicy.IsRightToLeftCulture()
    End Function

End Class
End Namespace
