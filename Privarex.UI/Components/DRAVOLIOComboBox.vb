' Implements a drop-down selection control that holds a list of strings and one selected index,
' draws a themed surface with a chevron and the selected text, and shows its list in a floating
' popup hosted by a float runtime. Mouse, key and typed-text input all end in the SelectedIndex
' setter, which normalises the value, pushes it to any open popup and raises SelectionChanged.
' Opening runs through ToggleDropdown, which builds the list content, sizes and places it, and
' hands it to a DropDownService whose delegates look up the float runtime on each call. Render
' records the last snapped pixel bounds, which popup anchoring and sizing fall back on. Item
' changes, disabling, hiding, focus loss and runtime swaps close the popup first, so an open popup
' is not left showing an outdated list.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Text

Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Controls
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Performance
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Values
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports DRAVOLIOTextAlign = Privarex.UI.Values.TypographyTextPrimitives.TextAlign
Imports Privarex.UI.Components.ListPopup
Imports Privarex.UI.General
Imports Privarex.UI.Timing

Namespace Components
Public NotInheritable Class DRAVOLIOComboBox
    Inherits DRAVOLIOControlBase
    Implements IMASControlRuntimeServicesConsumer
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract
    Implements IMASLayoutSemanticBoundsProvider

    ''' <summary>
    ''' Resolved once for the type and shared by every instance. Render asserts it is consumable
    ''' before drawing, and the shadow painter, surface painter and interaction resolver all take it
    ''' as input.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOComboBox))

    ''' <summary>
    ''' Backing list for the items. It never holds Nothing, because both SetItems and AddItems store
    ''' String.Empty in place of a Nothing entry.
    ''' </summary>
    Private ReadOnly _items As New List(Of String)()
    ''' <summary>
    ''' Read-only wrapper over _items, created once in the constructor and returned by Items.
    ''' Because it wraps the list, callers see later changes without being able to make them.
    ''' </summary>
    Private ReadOnly _itemsView As ReadOnlyCollection(Of String)
    ''' <summary>
    ''' -1 means no selection. Every path keeps the value within -1 to Count-1: the setter and
    ''' AddItems normalise it, SetItems sets 0 or -1, and ClearItems sets -1.
    ''' </summary>
    Private _selectedIndex As Integer = -1
    Public Event SelectionChanged As EventHandler
    ''' <summary>
    ''' These three flags, together with keyboard focus, feed
    ''' ResolveComboBoxDRAVOLIOInteractionState to pick the overlay state drawn by
    ''' DrawInteractionOverlay.
    ''' </summary>
    Private _hover As Boolean
    Private _pressed As Boolean
    ''' <summary>
    ''' The control's own record of whether the popup is open. The runtime can disagree, so
    ''' ToggleDropdown checks the runtime after showing, and the content's closed callback clears
    ''' this flag.
    ''' </summary>
    Private _isDropdownOpen As Boolean
    ''' <summary>
    ''' Last snapped base rectangle from Render. It is the second fallback for the popup anchor and
    ''' the fallback anchor width when the resolved anchor is 1 px wide or less.
    ''' </summary>
    Private _lastPixelBounds As SKRect
    Private _keyboardSearchPrefix As String = String.Empty
    ''' <summary>
    ''' Time of the last typeahead keystroke. Date.MinValue makes the gap to the next keystroke
    ''' exceed 900 ms, so the next search starts a fresh prefix.
    ''' </summary>
    Private _keyboardSearchLastUtc As Date = Date.MinValue
    ''' <summary>
    ''' Explicitly assigned float runtime. When set, ResolveFloatRuntime prefers it over the one
    ''' offered by _comboRuntimeServices.
    ''' </summary>
    Private _floatRuntime As DRAVOLIOFloatRuntime
    Private _comboRuntimeServices As DRAVOLIOControlRuntimeServices
    ''' <summary>
    ''' Runner for the current press animation. PulsePress replaces it on every press, and
    ''' StopPressPulse disposes it and sets it to Nothing.
    ''' </summary>
    Private _pressPulseRunner As DRAVOLIOMotionTimelineRunner


    ''' <summary>
    ''' Owns the current popup handle and content. Popups are shown and closed only through this
    ''' service, using the three delegates passed in the constructor.
    ''' </summary>
    Private ReadOnly _ddService As DropDownService
    Private ReadOnly _shadowPainter As New DRAVOLIOShadowPainter()
    Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
    ''' <summary>
    ''' Optional callback giving the drawing surface size in pixels. ResolveSurfaceSizePx asks it
    ''' first, ignores results of 1 px or less in either dimension, and swallows its exceptions.
    ''' </summary>
    Friend Property SurfaceSizeProvider As Func(Of SKSizeI) = Nothing

    ''' <summary>
    ''' Assigning the same reference does nothing. A different runtime closes the popup first,
    ''' because the current handle was issued by the previous runtime.
    ''' </summary>
    Friend Property [FloatRuntime] As DRAVOLIOFloatRuntime
        Get
            Return _floatRuntime
        End Get
        Set(value As DRAVOLIOFloatRuntime)
            If Object.ReferenceEquals(_floatRuntime, value) Then Return
            ' Closing comes before the swap, so the service's close delegate still resolves the
            ' old runtime, which is the one that opened the handle.
            CloseDropdownSafe()
            _floatRuntime = value
            InvalidateVisual()
        End Set
    End Property

    Public Sub New()
        ' The view is created before the service, so Items is usable as soon as construction ends.
        _itemsView = _items.AsReadOnly()
        ' The three delegates check whether a handle is open, close a handle, and show a popup.
        ' Each one resolves the float runtime at call time, so a runtime bound after construction
        ' still works. The first two return False when no runtime exists, the handle is Nothing,
        ' or the runtime throws.
        _ddService = New DropDownService(
            Function(handle As DRAVOLIOFloatHandle) As Boolean
                Dim floatRuntime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
                If floatRuntime Is Nothing Then Return False
                If handle Is Nothing Then Return False
                Try
                    Return floatRuntime.IsOpen(handle)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, ".ctor", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\ComboBox\DRAVOLIOComboBox.vb", 92)
                    Return False
                End Try
            End Function,
            Function(handle As DRAVOLIOFloatHandle) As Boolean
                Dim floatRuntime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
                If floatRuntime Is Nothing Then Return False
                If handle Is Nothing Then Return False
                Try
                    Return floatRuntime.Close(handle, DRAVOLIOFloatCloseReason.Programmatic)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, ".ctor", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\ComboBox\DRAVOLIOComboBox.vb", 107)
                    Return False
                End Try
            End Function,
            Function(ownerKey As String, content As IMASFloatContent, boundsPx As SKRect) ShowDropDownFloat(ownerKey, content, boundsPx))
    End Sub

    ''' <summary>
    ''' Public factory that returns a new control with no items and no selection.
    ''' </summary>
    Public Shared Function Create() As DRAVOLIOComboBox
        Return New DRAVOLIOComboBox()
    End Function

    Friend Shared Function [Default]() As DRAVOLIOComboBox
        Return Create()
    End Function

    ''' <summary>
    ''' Sets the local layout bounds and returns the same instance, so calls can be chained like the
    ''' other With methods.
    ''' </summary>
    Friend Function SetBounds(bounds As SKRect) As DRAVOLIOComboBox
        Me.SetLocalLayoutBoundsInternal(bounds)
        Return Me
    End Function

    Friend Function WithBounds(bounds As SKRect) As DRAVOLIOComboBox
        Return Me.SetBounds(bounds)
    End Function

    Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOComboBox
        ' Negative sizes clamp to zero. For example, WithBounds(10, 20, -5, 30) produces the rect
        ' (10, 20, 10, 50).
        Me.SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
        Return Me
    End Function

    Public Function WithItems(items As IEnumerable(Of String)) As DRAVOLIOComboBox
        SetItems(items)
        Return Me
    End Function

    Public Function AddRange(items As IEnumerable(Of String)) As DRAVOLIOComboBox
        AddItems(items)
        Return Me
    End Function

    Public Function Clear() As DRAVOLIOComboBox
        ClearItems()
        Return Me
    End Function

    Public Function SelectIndex(index As Integer) As DRAVOLIOComboBox
        SelectedIndex = index
        Return Me
    End Function

    Public Function SelectFirstItem() As DRAVOLIOComboBox
        SelectFirst()
        Return Me
    End Function

    Friend Function WithSurfaceSizeProvider(provider As Func(Of SKSizeI)) As DRAVOLIOComboBox
        SurfaceSizeProvider = provider
        Return Me
    End Function

    Friend Function WithFloatRuntime(runtime As DRAVOLIOFloatRuntime) As DRAVOLIOComboBox
        [FloatRuntime] = runtime
        Return Me
    End Function

    ''' <summary>
    ''' A Nothing handler is ignored, and the same instance is returned either way.
    ''' </summary>
    Friend Function OnSelectionChanged(handler As EventHandler) As DRAVOLIOComboBox
        If Not handler Is Nothing Then
            AddHandler SelectionChanged, handler
        End If
        Return Me
    End Function

    ''' <summary>
    ''' The lambda reads SelectedIndex and SelectedText when the event fires, so the action sees the
    ''' new selection. The wrapper delegate is not kept, so this subscription cannot be removed
    ''' later with RemoveHandler.
    ''' </summary>
    Friend Function OnSelectionChanged(action As Action(Of DRAVOLIOComboBox, Integer, String)) As DRAVOLIOComboBox
        If action Is Nothing Then
            Return Me
        End If
        AddHandler SelectionChanged, Sub(sender, e) action(Me, SelectedIndex, SelectedText)
        Return Me
    End Function

    ''' <summary>
    ''' Runs the full intrinsic measurement and keeps only the desired size. GetMinLayoutSize runs
    ''' the same measurement and keeps MinSize.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    ''' <summary>
    ''' The desired width comes from the widest of the placeholder or selected text and all item
    ''' texts. The minimum size is fixed, and the maximum is unbounded in both directions.
    ''' </summary>
    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim desired As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxDesiredSize(ResolveIntrinsicTextWidth(resolvedContext))
        Dim minimum As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxMinimumSize()
        Dim contentInset As DRAVOLIOLayoutInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateComboBoxContentInset()
        Return DRAVOLIOSizeResolver.FromMeasured(
            desired,
            minimum,
            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
            intent,
            resolvedContext,
            False,
            False,
            contentInset,
            DRAVOLIOIntrinsicControlSizeMetrics.InputVisualOverflowInset,
            DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desired, resolvedContext.Density),
            False)
    End Function

    ''' <summary>
    ''' Always uses the popup-trigger policy for the default slot. The outer bounds and size result
    ''' are not consulted.
    ''' </summary>
    Friend Function ResolveLayoutSemanticBounds(outerBounds As SKRect, sizeResult As DRAVOLIOSizeResult, defaultSlot As DRAVOLIOLayoutSlot) As DRAVOLIOLayoutSemanticBounds Implements IMASLayoutSemanticBoundsProvider.ResolveLayoutSemanticBounds
        Return DRAVOLIOLayoutSemanticBoundsPolicy.ForInputPopupTriggerSurface(defaultSlot)
    End Function

    ''' <summary>
    ''' With no selection, the "Select..." placeholder is measured, so an empty control still
    ''' reserves room for it. For items "A" and "Longer", the result is the width of "Longer" unless
    ''' the placeholder is wider.
    ''' </summary>
    Private Function ResolveIntrinsicTextWidth(context As DRAVOLIOSizeContext) As Single
        Dim result As Single = MeasureIntrinsicText(context, If(String.IsNullOrEmpty(Me.SelectedText), "Select...", Me.SelectedText))
        For Each item As String In _items
            result = Math.Max(result, MeasureIntrinsicText(context, item))
        Next
        Return result
    End Function

    Private Shared Function MeasureIntrinsicText(context As DRAVOLIOSizeContext, text As String) As Single
        ' Text is measured on one line with unlimited width, and any negative width clamps to
        ' zero.
        Dim measured As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.Measure(context?.IntegrationContext, If(text, String.Empty), DRAVOLIOTextStyle.SelectionText, Single.PositiveInfinity, False)
        Return Math.Max(0.0F, measured.Size.Width)
    End Function

    ''' <summary>
    ''' A Nothing context falls back to the default context built by EnsureContext.
    ''' </summary>
    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        End If
        Return context.ToSizeContext()
    End Function

    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOComboBox
        SetSize(sizeIntent)
        Return Me
    End Function

    ''' <summary>
    ''' Opens the popup when closed and closes it when open. Opening sets the open flag, builds list
    ''' content with callbacks, sizes and places it, and shows it. State is rolled back if the
    ''' layout plan collapses the popup, the runtime did not open it, or showing throws.
    ''' </summary>
    Private Sub ToggleDropdown(ctx As DRAVOLIOThemeContext)
        DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(DRAVOLIOPerformanceConsumerKind.ComboBox, "DRAVOLIOComboBox.ToggleDropdown")
        ' Without a theme context or a float runtime there is nowhere to show the popup, so the
        ' call does nothing and state is unchanged.
        If ctx Is Nothing OrElse ResolveFloatRuntime() Is Nothing Then Return
        If Not Enabled OrElse Not Visible Then Return
        ' An empty list closes any leftover popup instead of opening an empty one.
        If _items.Count <= 0 Then
            CloseDropdownSafe()
            Return
        End If

        ' An anchor 1 px or less in either dimension means the control has no usable on-screen
        ' area yet, so the call returns without changing state.
        Dim anchorBounds As SKRect = ResolveDropdownAnchorBoundsPx(_lastPixelBounds)
        If anchorBounds.Width <= 1.0F OrElse anchorBounds.Height <= 1.0F Then Return

        ' A second toggle while open closes the popup.
        If _isDropdownOpen Then
            CloseDropdownSafe()
            InvalidateVisual()
            Return
        End If

        ' Any popup the service still holds is closed before opening. The open flag is set before
        ' the content is built, so the next paint shows the open state.
        _ddService.CloseAny()
        _isDropdownOpen = True
        InvalidateVisual()

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim layoutPlan As DRAVOLIOComboBoxLayoutPlan = DRAVOLIOComboBoxLayoutPlan.Create(ctx, anchorBounds, SizeIntent)
        ' The layout plan can ask for no popup at this size. The open flag and input state are
        ' then reverted, and nothing is shown.
        If Not layoutPlan Is Nothing AndAlso layoutPlan.CollapsePopup Then
            _isDropdownOpen = False
            ResetInputAll()
            InvalidateVisual()
            Return
        End If

        ' Picking an item commits through the SelectedIndex setter, which raises SelectionChanged,
        ' and then closes the popup. The third callback resets the open, pressed and hover state
        ' when the content reports it has closed.
        Dim content As IMASFloatContent = New DRAVOLIODropDownListFloatContent(
            _items,
            _selectedIndex,
            Sub(index, text)
                SelectedIndex = index
                CloseDropdownSafe()
            End Sub,
            Sub()
                _hover = True
                InvalidateVisual()
            End Sub,
            Sub()
                _isDropdownOpen = False
                _pressed = False
                _hover = False
                StopPressPulse(False)
                InvalidateVisual()
            End Sub,
            Function(contract, w, h, d, total)
                Dim metricDpi As Single = d
                ' The list lays out with the plan's metric scale. For example, d = 1.5 with
                ' MetricScale = 0.9 gives 1.35, which is then passed through SafeDpi.
                If Not layoutPlan Is Nothing Then metricDpi = PixelSnap.SafeDpi(d * layoutPlan.MetricScale)
                Return ListPopupLayout.Build(contract, w, h, metricDpi, total)
            End Function,
            ctx,
            Function() If(Host Is Nothing, Nothing, Host.TryGetContext()))

        ' The size is computed first, then the position policy places it next to the anchor.
        ' Without a plan the gap is 6 logical px, which is 9 px at dpi 1.5.
        Dim floatAnchorPx As SKRect = anchorBounds
        Dim szPx As SKSize = CalculateDropdownSizePx(ctx, dpi, floatAnchorPx)
        Dim pos As SKRect = DropDownPositionPolicy.Calculate(
            floatAnchorPx,
            szPx,
            dpi,
            If(layoutPlan Is Nothing, 6.0F * dpi, layoutPlan.DropGapPx),
            ResolveSurfaceSizeProvider())

        ' ShowOwned reaches ShowDropDownFloat, which can return Nothing if the runtime is missing
        ' or the bounds are too small. The IsOpen check catches that case and rolls the state back
        ' so the flag matches reality.
        Try
            _ddService.ShowOwned(Me, content, pos)
            If Not IsCurrentDropdownHandleOpen() Then
                _ddService.CloseAny()
                _isDropdownOpen = False
                ResetInputAll()
                InvalidateVisual()
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOComboBox) & ".ToggleDropdown.ShowOwned", NameOf(ToggleDropdown), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\ComboBox\DRAVOLIOComboBox.Dropdown.vb", 131)
            _isDropdownOpen = False
            ResetInputAll()
            InvalidateVisual()
        End Try
    End Sub

    ''' <summary>
    ''' Always clears the open flag and input state and repaints. The service is asked to close only
    ''' if the flag was set or it still holds a handle or content, so repeated calls do no further
    ''' work.
    ''' </summary>
    Private Sub CloseDropdownSafe()
        DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(DRAVOLIOPerformanceConsumerKind.ComboBox, "DRAVOLIOComboBox.CloseDropdownSafe")
        Dim wasOpen As Boolean = _isDropdownOpen
        Dim hasService As Boolean = Not _ddService Is Nothing AndAlso (Not _ddService.CurrentHandle Is Nothing OrElse Not _ddService.CurrentContent Is Nothing)
        _isDropdownOpen = False
        ResetInputAll()
        If wasOpen OrElse hasService Then _ddService.CloseIfOwnedBy(Me)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Show delegate for the service. It normalises the bounds, rejects anything 1 px or less, uses
    ''' a default owner key when none is given, and builds a popup request. The request's show
    ''' policy closes an earlier popup from the same owner before showing.
    ''' </summary>
    Private Function ShowDropDownFloat(ownerKey As String, content As IMASFloatContent, boundsPx As SKRect) As DRAVOLIOFloatHandle
        Dim floatRuntime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
        If floatRuntime Is Nothing Then Return Nothing
        If content Is Nothing Then Return Nothing
        ' Normalising can shrink and shift the rect to fit the surface, and it returns Empty for
        ' invalid input, which the next check rejects.
        boundsPx = NormalizeDropdownFloatBoundsPx(boundsPx)
        If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return Nothing

        If String.IsNullOrWhiteSpace(ownerKey) Then ownerKey = "DRAVOLIO.ComboBox.DropDownList"
        Dim request As New DRAVOLIOFloatRequest With {
            .FloatKey = "DRAVOLIO.DropDownList",
            .OwnerKey = ownerKey,
            .Content = content,
            .RequestedSlot = DRAVOLIOFloatSlot.Popup,
            .RequestedScope = DRAVOLIOFloatScope.Owner,
            .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
            .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            .AnchorRectPx = ResolveDropdownAnchorBoundsPx(boundsPx),
            .InitialBoundsPx = boundsPx,
            .AvailableBoundsPx = ResolveAvailableBoundsPx(boundsPx),
            .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.DropDownList()
        }
        Return floatRuntime.Show(request)
    End Function

    ''' <summary>
    ''' Anchor resolution tries three sources in order: the layout anchor at the host dpi, then the
    ''' bounds from the last render, then the caller's fallback. A missing host, or a host whose Dpi
    ''' throws, is treated as dpi 1.
    ''' </summary>
    Private Function ResolveDropdownAnchorBoundsPx(fallbackBoundsPx As SKRect) As SKRect
        Dim dpi As Single = 1.0F
        If Not Host Is Nothing Then
            Try
                dpi = PixelSnap.SafeDpi(Host.Dpi)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOComboBox) & ".ResolveDropdownAnchorDpi", NameOf(ResolveDropdownAnchorBoundsPx), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\ComboBox\DRAVOLIOComboBox.Dropdown.vb", 198)
                dpi = 1.0F
            End Try
        End If

        Dim layoutBounds As SKRect = GetLayoutFloatAnchorBoundsPxInternal(dpi)
        If layoutBounds.Width > 1.0F AndAlso layoutBounds.Height > 1.0F Then Return layoutBounds
        If _lastPixelBounds.Width > 1.0F AndAlso _lastPixelBounds.Height > 1.0F Then Return _lastPixelBounds
        Return fallbackBoundsPx
    End Function

    ''' <summary>
    ''' Swaps inverted edges, rejects NaN or infinite edges and sizes of 1 px or less, then fits the
    ''' rect into the available area. It first shrinks the rect to that area, then shifts it inside.
    ''' For example, a rect from x=700 to 900 on an 800 px surface moves to 600 to 800.
    ''' </summary>
    Private Function NormalizeDropdownFloatBoundsPx(boundsPx As SKRect) As SKRect
        If boundsPx.IsEmpty Then Return SKRect.Empty

        Dim left As Single = Math.Min(boundsPx.Left, boundsPx.Right)
        Dim top As Single = Math.Min(boundsPx.Top, boundsPx.Bottom)
        Dim right As Single = Math.Max(boundsPx.Left, boundsPx.Right)
        Dim bottom As Single = Math.Max(boundsPx.Top, boundsPx.Bottom)
        If Single.IsNaN(left) OrElse Single.IsInfinity(left) Then Return SKRect.Empty
        If Single.IsNaN(top) OrElse Single.IsInfinity(top) Then Return SKRect.Empty
        If Single.IsNaN(right) OrElse Single.IsInfinity(right) Then Return SKRect.Empty
        If Single.IsNaN(bottom) OrElse Single.IsInfinity(bottom) Then Return SKRect.Empty

        Dim normalized As New SKRect(left, top, right, bottom)
        If normalized.Width <= 1.0F OrElse normalized.Height <= 1.0F Then Return SKRect.Empty

        Dim available As SKRect = ResolveAvailableBoundsPx(normalized)
        ' If no usable available area can be found, the rect is only snapped to half pixels and
        ' not clamped.
        If available.Width <= 1.0F OrElse available.Height <= 1.0F Then Return PixelSnap.SnapRectHalf(normalized)

        Dim width As Single = Math.Min(normalized.Width, available.Width)
        Dim height As Single = Math.Min(normalized.Height, available.Height)
        Dim x As Single = normalized.Left
        Dim y As Single = normalized.Top
        If x < available.Left Then x = available.Left
        If y < available.Top Then y = available.Top
        If x + width > available.Right Then x = available.Right - width
        If y + height > available.Bottom Then y = available.Bottom - height
        Return PixelSnap.SnapRectHalf(New SKRect(x, y, x + width, y + height))
    End Function

    ''' <summary>
    ''' Uses the surface size when it is larger than 1 px each way. Otherwise it builds an area that
    ''' reaches 4 px past the fallback's right and bottom edges; for example, (10, 10, 110, 60)
    ''' gives (0, 0, 114, 64).
    ''' </summary>
    Private Function ResolveAvailableBoundsPx(fallbackBoundsPx As SKRect) As SKRect
        Dim surfaceSizePx As SKSizeI = ResolveSurfaceSizePx()
        If surfaceSizePx.Width > 1 AndAlso surfaceSizePx.Height > 1 Then
            Return New SKRect(0.0F, 0.0F, CSng(surfaceSizePx.Width), CSng(surfaceSizePx.Height))
        End If
        Return New SKRect(0.0F, 0.0F, Math.Max(fallbackBoundsPx.Right + 4.0F, fallbackBoundsPx.Width), Math.Max(fallbackBoundsPx.Bottom + 4.0F, fallbackBoundsPx.Height))
    End Function

    ''' <summary>
    ''' Any value below -1 or at or above Count becomes -1. With three items, 3 gives -1 and 2 stays
    ''' 2.
    ''' </summary>
    Private Function NormalizeSelectionIndex(value As Integer) As Integer
        If value < -1 OrElse value >= _items.Count Then Return -1
        Return value
    End Function

    ''' <summary>
    ''' Returns 8, which is 9 rows minus one. PageUp and PageDown use it as their step.
    ''' </summary>
    Private Function GetKeyboardPageStep() As Integer
        Dim visibleRows As Integer = 9
        If visibleRows <= 0 Then visibleRows = 5
        Return Math.Max(1, visibleRows - 1)
    End Function

    ''' <summary>
    ''' Exceptions from subscribers are swallowed, so a failing handler cannot break the input or
    ''' item-mutation path that raised the event.
    ''' </summary>
    Private Sub RaiseSelectionChangedSafe()
        Try
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, NameOf(DRAVOLIOComboBox) & ".SelectionChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RaiseSelectionChangedSafe), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\ComboBox\DRAVOLIOComboBox.Helpers.vb", 48)
        End Try
    End Sub

    ''' <summary>
    ''' The event fires when either the index or the text changes, with text compared ordinally. For
    ''' example, replacing ["A","B"] selected at 0 with ["C"] keeps index 0, but "A" differs from
    ''' "C", so the event is raised.
    ''' </summary>
    Private Sub RaiseSelectionChangedIfEffectiveValueChanged(previousIndex As Integer, previousText As String)
        If previousIndex <> _selectedIndex OrElse Not String.Equals(If(previousText, String.Empty), SelectedText, StringComparison.Ordinal) Then RaiseSelectionChangedSafe()
    End Sub

    ''' <summary>
    ''' Only acts while the popup is open and the service's content is the drop-down list type.
    ''' Content failures are swallowed.
    ''' </summary>
    Private Sub SyncOpenDropdownSelection()
        If Not _isDropdownOpen OrElse _ddService Is Nothing Then Return

        Dim content As DRAVOLIODropDownListFloatContent = TryCast(_ddService.CurrentContent, DRAVOLIODropDownListFloatContent)
        If content Is Nothing Then Return

        Try
            content.SyncSelectedIndexFromOwner(_selectedIndex)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOComboBox) & ".SyncDropdownSelection", NameOf(SyncOpenDropdownSelection), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\ComboBox\DRAVOLIOComboBox.Helpers.vb", 76)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the runtime whether the service's current handle is really open. ToggleDropdown uses
    ''' this right after ShowOwned.
    ''' </summary>
    Private Function IsCurrentDropdownHandleOpen() As Boolean
        Dim floatRuntime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
        If floatRuntime Is Nothing Then Return False
        If _ddService Is Nothing Then Return False
        If _ddService.CurrentHandle Is Nothing Then Return False
        Try
            Return floatRuntime.IsOpen(_ddService.CurrentHandle)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOComboBox) & ".VerifyDropdownHandle", NameOf(IsCurrentDropdownHandleOpen), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\ComboBox\DRAVOLIOComboBox.Helpers.vb", 90)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The explicitly assigned runtime wins over the one from bound services. Nothing means no
    ''' popup can be shown.
    ''' </summary>
    Private Function ResolveFloatRuntime() As DRAVOLIOFloatRuntime
        If Not _floatRuntime Is Nothing Then Return _floatRuntime
        If Not _comboRuntimeServices Is Nothing Then Return _comboRuntimeServices.TryGetFloatRuntime()
        Return Nothing
    End Function

    ''' <summary>
    ''' The returned lambda resolves the size each time it is called, so the position policy sees
    ''' the current surface size.
    ''' </summary>
    Private Function ResolveSurfaceSizeProvider() As Func(Of SKSizeI)
        Return Function() ResolveSurfaceSizePx()
    End Function

    ''' <summary>
    ''' Sources are tried in order: the provider callback, then bound services, then Empty.
    ''' </summary>
    Private Function ResolveSurfaceSizePx() As SKSizeI
        If Not SurfaceSizeProvider Is Nothing Then
            Try
                Dim provided As SKSizeI = SurfaceSizeProvider.Invoke()
                If provided.Width > 1 AndAlso provided.Height > 1 Then Return provided
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOComboBox) & ".SurfaceSizeProvider", NameOf(ResolveSurfaceSizePx), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\ComboBox\DRAVOLIOComboBox.Helpers.vb", 118)
            End Try
        End If
        If Not _comboRuntimeServices Is Nothing Then Return _comboRuntimeServices.TryGetSurfaceSizePx()
        Return SKSizeI.Empty
    End Function

    ''' <summary>
    ''' Width comes from the anchor width, falling back to the last render width, combined with the
    ''' widest item text. Height comes from the item count, bounded by the plan's limits. Without a
    ''' plan the limits are 260 and 80 logical px times dpi; at dpi 2 that is 520 and 160.
    ''' </summary>
    Private Function CalculateDropdownSizePx(ctx As DRAVOLIOThemeContext, dpi As Single, anchorBoundsPx As SKRect) As SKSize
        dpi = PixelSnap.SafeDpi(dpi)
        Dim anchorWidthPx As Single = If(anchorBoundsPx.Width > 1.0F, anchorBoundsPx.Width, _lastPixelBounds.Width)
        Dim layoutPlan As DRAVOLIOComboBoxLayoutPlan = DRAVOLIOComboBoxLayoutPlan.Create(ctx, anchorBoundsPx, SizeIntent)
        Dim maxHeightPx As Single = If(layoutPlan Is Nothing, 260.0F * dpi, layoutPlan.PopupMaxHeightPx)
        Dim metricDpi As Single = If(layoutPlan Is Nothing, dpi, layoutPlan.MetricDpi)
        Dim preferredWidth As Single = EstimatePreferredDropdownItemTextWidthPx(ctx)
        Dim widthPx As Single = DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxDropdownPreferredWidthPx(anchorWidthPx, preferredWidth, _items.Count, dpi)
        Dim heightPx As Single = ListPopupLayout.EstimatePreferredHeightPx(
            dpi,
            _items.Count,
            maxHeightPx,
            If(layoutPlan Is Nothing, 80.0F * dpi, layoutPlan.PopupMinHeightPx),
            metricDpi)
        Return New SKSize(Math.Max(1.0F, widthPx), Math.Max(1.0F, heightPx))
    End Function

    ''' <summary>
    ''' Measures item text with the Body style. Intrinsic sizing uses SelectionText instead. Returns
    ''' 0 when there is no typography.
    ''' </summary>
    Private Function EstimatePreferredDropdownItemTextWidthPx(ctx As DRAVOLIOThemeContext) As Single
        If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return 0.0F

        Using paint As SKPaint = ctx.Typography.CreatePaint(DRAVOLIOTextStyle.Body, SKColors.Black)
            If paint Is Nothing Then Return 0.0F
            PrepareMeasurementPaint(paint)
            Dim maxWidth As Single = 0.0F
            Dim count As Integer = 0
            For Each item As String In _items
                maxWidth = Math.Max(maxWidth, DRAVOLIOShapedText.MeasureWidth(If(item, String.Empty), paint))
                count += 1
                ' At most the first 250 items are measured, so very long lists cost at most 250
                ' measurements. Later, wider items are not counted.
                If count >= 250 Then Exit For
            Next
            Return maxWidth
        End Using
    End Function

    Private Shared Sub PrepareMeasurementPaint(paint As SKPaint)
        If paint Is Nothing Then Return
        paint.IsAntialias = True
        paint.IsDither = True
    End Sub


    ''' <summary>
    ''' Priority runs disabled, then pressed, then open, then keyboard focus, then hover. An open
    ''' popup therefore draws the focused state even without keyboard focus.
    ''' </summary>
    Private Shared Function ResolveComboBoxDRAVOLIOInteractionState(
        isEnabled As Boolean,
        isPressed As Boolean,
        isOpen As Boolean,
        isHover As Boolean,
        hasFocus As Boolean) As DRAVOLIOInteractionState
        If Not isEnabled Then Return DRAVOLIOInteractionState.Disabled
        If isPressed Then Return DRAVOLIOInteractionState.Pressed
        If isOpen Then Return DRAVOLIOInteractionState.Focused
        If hasFocus Then Return DRAVOLIOInteractionState.Focused
        If isHover Then Return DRAVOLIOInteractionState.Hovered
        Return DRAVOLIOInteractionState.Enabled
    End Function

    ''' <summary>
    ''' Stops any running pulse, keeping the pressed flag set, then starts a PressDown timeline.
    ''' Each frame repaints, and completion clears the pressed flag.
    ''' </summary>
    Private Sub PulsePress()
        _pressed = True
        StopPressPulse(False)
        _pressed = True
        Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.PressDown, 0.0F, 1.0F)
        _pressPulseRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me, NameOf(DRAVOLIOComboBox) & ".PressPulse", plan, AddressOf InvalidateVisual, AddressOf ApplyPressPulseMotionFrame, AddressOf CompletePressPulseMotionFrame, Nothing)
        _pressPulseRunner.Start()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Each frame only requests a repaint. Render reads the interaction state from the flags, not
    ''' from the frame.
    ''' </summary>
    Private Sub ApplyPressPulseMotionFrame(frame As DRAVOLIOMotionFrame)
        If frame Is Nothing Then Return
        InvalidateVisual()
    End Sub

    Private Sub CompletePressPulseMotionFrame(frame As DRAVOLIOMotionFrame)
        CompletePressPulse()
    End Sub

    ''' <summary>
    ''' Ends the pulse. The pressed flag is cleared only here or when StopPressPulse is called with
    ''' True.
    ''' </summary>
    Private Sub CompletePressPulse()
        StopPressPulse(False)
        _pressed = False
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Disposes and drops the runner. clearPressed decides whether the pressed flag is reset too,
    ''' and mouse leave and cancel pass False and clear it themselves.
    ''' </summary>
    Private Sub StopPressPulse(clearPressed As Boolean)
        If Not _pressPulseRunner Is Nothing Then
            _pressPulseRunner.Dispose()
            _pressPulseRunner = Nothing
        End If
        If clearPressed Then
            _pressed = False
        End If
    End Sub

    ''' <summary>
    ''' Typeahead across keystrokes. For example, "b" then "e" within 900 ms searches "be". If no
    ''' item starts with "be", it retries with just "e", and a match makes "e" the new prefix. Any
    ''' non-empty text returns True, even with an empty list or no match, so the input counts as
    ''' handled.
    ''' </summary>
    Private Function ApplyKeyboardTextSearch(text As String) As Boolean
        Dim normalizedText As String = NormalizeKeyboardSearchInput(text)
        If normalizedText.Length = 0 Then Return False
        If _items.Count <= 0 Then Return True

        Dim nowUtc As Date = DRAVOLIOInteractionClock.UtcNow()
        ' A gap over 900 ms starts a new prefix instead of extending the old one.
        If (nowUtc - _keyboardSearchLastUtc).TotalMilliseconds > 900.0 Then
            _keyboardSearchPrefix = String.Empty
        End If
        _keyboardSearchLastUtc = nowUtc
        _keyboardSearchPrefix += normalizedText
        If SelectFirstMatchingText(_keyboardSearchPrefix) Then Return True
        If normalizedText.Length < _keyboardSearchPrefix.Length AndAlso SelectFirstMatchingText(normalizedText) Then
            _keyboardSearchPrefix = normalizedText
            Return True
        End If
        Return True
    End Function

    ''' <summary>
    ''' Control characters such as backspace and tab are removed. Input made only of them becomes
    ''' empty, so OnTextInput reports it as not handled.
    ''' </summary>
    Private Shared Function NormalizeKeyboardSearchInput(text As String) As String
        If String.IsNullOrEmpty(text) Then Return String.Empty
        Dim sb As New StringBuilder(text.Length)
        For Each ch As Char In text
            If Not Char.IsControl(ch) Then sb.Append(ch)
        Next
        Return sb.ToString()
    End Function

    Private Function SelectFirstMatchingText(prefix As String) As Boolean
        If String.IsNullOrEmpty(prefix) OrElse _items.Count <= 0 Then Return False
        ' A single-character search starts just after the current selection and wraps, so the
        ' current item is tested last. Repeating a letter after the 900 ms gap cycles through the
        ' items with that initial. A longer prefix starts at the current selection, so it stays
        ' put while it still matches.
        Dim startIndex As Integer = If(_selectedIndex >= 0, (_selectedIndex + If(prefix.Length > 1, 0, 1)) Mod _items.Count, 0)
        For i As Integer = 0 To _items.Count - 1
            Dim index As Integer = (startIndex + i) Mod _items.Count
            Dim itemText As String = If(_items(index), String.Empty)
            ' Uses a culture-aware, case-insensitive prefix match, and the first match in wrap
            ' order wins. With items "Apple", "Bean", "Bread" and Bean selected, "b" starts at
            ' Bread and picks it.
            If itemText.StartsWith(prefix, StringComparison.CurrentCultureIgnoreCase) Then
                SelectedIndex = index
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Date.MinValue guarantees that the next keystroke exceeds the 900 ms gap and starts a new
    ''' prefix.
    ''' </summary>
    Private Sub ResetKeyboardSearch()
        _keyboardSearchPrefix = String.Empty
        _keyboardSearchLastUtc = Date.MinValue
    End Sub

    ''' <summary>
    ''' Also closes when the flag is already clear but the service still holds a handle or content,
    ''' so no orphan popup outlives the item change.
    ''' </summary>
    Private Sub CloseDropdownForItemMutation()
        If _isDropdownOpen Then
            CloseDropdownSafe()
            Return
        End If
        If Not _ddService Is Nothing AndAlso (Not _ddService.CurrentHandle Is Nothing OrElse Not _ddService.CurrentContent Is Nothing) Then CloseDropdownSafe()
    End Sub

    ''' <summary>
    ''' Clears hover, the typeahead buffer and the pressed state, and stops any press animation.
    ''' </summary>
    Private Sub ResetInputAll()
        _hover = False
        ResetKeyboardSearch()
        StopPressPulse(True)
    End Sub

    ''' <summary>
    ''' Hover follows whether the pointer is inside the pixel bounds, and a repaint happens only
    ''' when that changes.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
        If Not Enabled Then Return
        Dim bounds As SKRect = GetPixelBounds(ctx)
        Dim nextHover As Boolean = bounds.Contains(ptPx.X, ptPx.Y)
        If nextHover <> _hover Then
            _hover = nextHover
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Only a left click inside the bounds is handled. It takes focus, starts the press pulse and
    ''' toggles the popup, and returning True marks the click as consumed.
    ''' </summary>
    Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.ComboBox, NameOf(DRAVOLIOComboBox) & ".OnMouseDown")
        If Not Enabled Then Return False
        If button <> CInt(MouseButtons.Left) Then Return False
        Dim bounds As SKRect = GetPixelBounds(ctx)
        If Not bounds.Contains(ptPx.X, ptPx.Y) Then Return False

        RequestFocus()
        PulsePress()
        _hover = True
        InvalidateVisual()
        ToggleDropdown(ctx)
        Return True
    End Function

    ''' <summary>
    ''' Leaving clears hover and pressed, repainting only if either was set. Any pulse is stopped
    ''' regardless.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
        If _hover OrElse _pressed Then
            _hover = False
            _pressed = False
            InvalidateVisual()
        End If
        StopPressPulse(False)
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
        _pressed = False
        _hover = False
        StopPressPulse(False)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' When the popup is open, CloseDropdownSafe already resets hover, pressed and the pulse
    ''' through ResetInputAll, so an early return is enough.
    ''' </summary>
    Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
        If _isDropdownOpen Then
            CloseDropdownSafe()
            Return
        End If
        _pressed = False
        _hover = False
        StopPressPulse(False)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Enter and Space toggle the popup. Down opens it when closed and moves down when open. Up,
    ''' Home, End and the Page keys only move while open. Navigation keys are consumed even with no
    ''' items, while Escape is handled only when it closes an open popup.
    ''' </summary>
    Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
        DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.ComboBox, NameOf(DRAVOLIOComboBox) & ".OnKeyDown")
        If Not Enabled Then Return False

        Select Case keyCode
            Case Keys.Enter, Keys.Space
                RequestFocus()
                PulsePress()
                ToggleDropdown(ctx)
                Return True

            Case Keys.Down
                RequestFocus()
                If _items.Count <= 0 Then Return True

                If Not _isDropdownOpen Then
                    ToggleDropdown(ctx)
                ElseIf _selectedIndex < _items.Count - 1 Then
                    ' Stops at the last item, with no wrap-around.
                    SelectedIndex = SelectedIndex + 1
                End If
                Return True

            Case Keys.Up
                RequestFocus()
                If _items.Count <= 0 Then Return True

                If _isDropdownOpen AndAlso _selectedIndex > 0 Then
                    SelectedIndex = SelectedIndex - 1
                End If
                Return True

            Case Keys.Home
                RequestFocus()
                If _items.Count <= 0 Then Return True

                If _isDropdownOpen Then
                    SelectedIndex = 0
                End If
                Return True

            Case Keys.[End]
                RequestFocus()
                If _items.Count <= 0 Then Return True

                If _isDropdownOpen Then
                    SelectedIndex = _items.Count - 1
                End If
                Return True

            Case Keys.PageDown
                RequestFocus()
                If _items.Count <= 0 Then Return True

                If _isDropdownOpen Then
                    ' With 20 items and index 3 the result is 11; an index of -1 is treated as 0,
                    ' giving 8.
                    SelectedIndex = Math.Min(_items.Count - 1, Math.Max(0, _selectedIndex) + GetKeyboardPageStep())
                End If
                Return True

            Case Keys.PageUp
                RequestFocus()
                If _items.Count <= 0 Then Return True

                If _isDropdownOpen Then
                    ' From index 5 the result clamps at 0 instead of going to -3.
                    SelectedIndex = Math.Max(0, Math.Max(0, _selectedIndex) - GetKeyboardPageStep())
                End If
                Return True

            Case Keys.Escape
                If _isDropdownOpen Then
                    CloseDropdownSafe()
                    Return True
                End If
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Typed text takes focus and feeds typeahead. Empty text, or text entered while disabled, is
    ''' left unhandled.
    ''' </summary>
    Protected Overrides Function OnTextInput(ctx As DRAVOLIOThemeContext, text As String) As Boolean
        If Not Enabled OrElse String.IsNullOrEmpty(text) Then Return False
        RequestFocus()
        Return ApplyKeyboardTextSearch(text)
    End Function

    ''' <summary>
    ''' Replaces all items, storing String.Empty for Nothing entries, and selects the first item or
    ''' -1. The field is written directly, not through the setter, so at most one event is raised,
    ''' and only if the index or text actually changed.
    ''' </summary>
    Public Sub SetItems(items As IEnumerable(Of String))
        Dim previousIndex As Integer = _selectedIndex
        Dim previousText As String = SelectedText

        CloseDropdownForItemMutation()
        ResetKeyboardSearch()

        _items.Clear()
        If Not items Is Nothing Then
            For Each item As String In items
                _items.Add(If(item, String.Empty))
            Next
        End If

        _selectedIndex = If(_items.Count > 0, 0, -1)
        InvalidateVisual()
        RaiseSelectionChangedIfEffectiveValueChanged(previousIndex, previousText)
    End Sub

    ''' <summary>
    ''' Appends items. Nothing returns at once. An empty sequence still closes the popup and resets
    ''' typeahead but changes nothing else. A previous -1 becomes 0 once items exist.
    ''' </summary>
    Public Sub AddItems(items As IEnumerable(Of String))
        If items Is Nothing Then Return

        Dim previousIndex As Integer = _selectedIndex
        Dim previousText As String = SelectedText
        Dim added As Boolean = False

        CloseDropdownForItemMutation()
        ResetKeyboardSearch()

        For Each item As String In items
            _items.Add(If(item, String.Empty))
            added = True
        Next

        If Not added Then Return
        If _selectedIndex = -1 AndAlso _items.Count > 0 Then
            _selectedIndex = 0
        Else
            ' Appending never moves existing positions, so a valid index stays the same after
            ' normalising.
            _selectedIndex = NormalizeSelectionIndex(_selectedIndex)
        End If

        InvalidateVisual()
        RaiseSelectionChangedIfEffectiveValueChanged(previousIndex, previousText)
    End Sub

    ''' <summary>
    ''' Removes all items and clears the selection, raising the event only if something had been
    ''' selected.
    ''' </summary>
    Public Sub ClearItems()
        Dim previousIndex As Integer = _selectedIndex
        Dim previousText As String = SelectedText

        CloseDropdownForItemMutation()
        ResetKeyboardSearch()

        _items.Clear()
        _selectedIndex = -1
        InvalidateVisual()
        RaiseSelectionChangedIfEffectiveValueChanged(previousIndex, previousText)
    End Sub

    ''' <summary>
    ''' Selects the first item, or sets -1 when the list is empty. Both go through the setter, so
    ''' the event fires only on a change.
    ''' </summary>
    Public Sub SelectFirst()
        If _items.Count > 0 Then
            SelectedIndex = 0
        Else
            SelectedIndex = -1
        End If
    End Sub

    ''' <summary>
    ''' The popup is closed while the runtime references are still set, so it can be closed through
    ''' its runtime. Painter disposal failures are swallowed, and the references are dropped
    ''' afterwards.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            CloseDropdownSafe()
            StopPressPulse(True)
            Try
                _shadowPainter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\ComboBox\DRAVOLIOComboBox.Lifetime.vb", 37)
            End Try
            Try
                _primitives.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\ComboBox\DRAVOLIOComboBox.Lifetime.vb", 43)
            End Try
            SurfaceSizeProvider = Nothing
            _comboRuntimeServices = Nothing
            _floatRuntime = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' A live read-only view, so it reflects later SetItems, AddItems and ClearItems calls.
    ''' </summary>
    Public ReadOnly Property Items As IReadOnlyList(Of String)
        Get
            Return _itemsView
        End Get
    End Property

    Public ReadOnly Property ItemCount As Integer
        Get
            Return _items.Count
        End Get
    End Property

    ''' <summary>
    ''' The value is normalised before comparing. With three items, setting 7 becomes -1, and if the
    ''' selection was already -1, nothing happens and no event is raised.
    ''' </summary>
    Public Property SelectedIndex As Integer
        Get
            Return _selectedIndex
        End Get
        Set(value As Integer)
            Dim normalized As Integer = NormalizeSelectionIndex(value)
            If _selectedIndex = normalized Then Return
            _selectedIndex = normalized
            SyncOpenDropdownSelection()
            InvalidateVisual()
            RaiseSelectionChangedSafe()
        End Set
    End Property

    ''' <summary>
    ''' Returns String.Empty when nothing is selected. DrawText and intrinsic sizing then show or
    ''' measure the "Select..." placeholder.
    ''' </summary>
    Public ReadOnly Property SelectedText As String
        Get
            If _selectedIndex >= 0 AndAlso _selectedIndex < _items.Count Then
                Return If(_items(_selectedIndex), String.Empty)
            End If
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Draws in order: the shadow (only when enabled), the acrylic surface, the interaction
    ''' overlay, the chevron and the text. Nothing is drawn without a theme, a foundation surface
    ''' theme, or a snapped rect larger than 1 px.
    ''' </summary>
    Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        _contract.AssertConsumable()

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim app As IMASAppTheme = ctx.Theme
        If app Is Nothing Then Return
        Dim foundationTheme As IMASFoundationSurfaceTheme = DRAVOLIOAppThemeContracts.Foundation(app).Surface
        If foundationTheme Is Nothing Then Return
        Dim ringMetrics As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
        Dim rBase As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(pixelBounds, ringMetrics)
        If rBase.Width <= 1.0F OrElse rBase.Height <= 1.0F Then Return
        ' Stored for popup anchoring and width fallback in ToggleDropdown and
        ' CalculateDropdownSizePx.
        _lastPixelBounds = rBase
        Dim layoutPlan As DRAVOLIOComboBoxLayoutPlan = DRAVOLIOComboBoxLayoutPlan.Create(ctx, rBase, SizeIntent)
        Dim metricDpi As Single = If(layoutPlan Is Nothing, dpi, layoutPlan.MetricDpi)

        If Enabled Then
            _shadowPainter.DrawLayeredShadow(canvas, rBase, _contract, dpi, foundationTheme)
        End If

        _primitives.DrawAcrylicSurface(canvas, ctx, rBase, dpi, _contract)

        DrawInteractionOverlay(canvas, app, rBase, dpi)

        Dim chevRc As SKRect = DRAVOLIOVisualPrimitivesPainter.ComputeChevronDownGlyphRect(rBase, dpi)
        _primitives.DrawChevronDown(canvas, ctx, chevRc, dpi, Not Enabled)

        DrawText(canvas, ctx, rBase, dpi, metricDpi)
    End Sub

    ''' <summary>
    ''' The plain Enabled state draws no overlay, and it is also skipped when the spec enables
    ''' neither fill nor ring.
    ''' </summary>
    Private Sub DrawInteractionOverlay(canvas As SKCanvas, app As IMASAppTheme, rBase As SKRect, dpi As Single)
        If canvas Is Nothing OrElse app Is Nothing Then Return

        Dim state As DRAVOLIOInteractionState = ResolveComboBoxDRAVOLIOInteractionState(Enabled, _pressed, _isDropdownOpen, _hover, HasKeyboardFocus)
        If state = DRAVOLIOInteractionState.Enabled Then Return

        Dim spec As DRAVOLIOVisualInteractionOverlaySpec = DRAVOLIOInteractionResolver.Build(_contract, state, app, DRAVOLIOVisualInteractionIntent.Normal)

        If Not spec.FillEnabled AndAlso Not spec.RingEnabled Then Return
        DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, rBase, _contract, spec, dpi, -1.0F, -1.0F, -1.0F, -1.0F)
    End Sub

    ''' <summary>
    ''' Prefers the layout content bounds scaled to pixels and inset by the ring inset. At dpi 2
    ''' with inset 2, logical (10, 5, 110, 35) becomes (22, 12, 218, 68) before snapping. Otherwise
    ''' the bounds come from the base rect, leaving room for the right-side icon.
    ''' </summary>
    Private Function ResolveTextContentBoundsPx(rBase As SKRect, dpi As Single, metricDpi As Single) As SKRect
        Dim layoutLogicalBounds As SKRect = GetLayoutContentBoundsLogicalInternal()
        If layoutLogicalBounds.Width > 1.0F AndAlso layoutLogicalBounds.Height > 1.0F Then
            Dim layoutPixelBounds As New SKRect(layoutLogicalBounds.Left * dpi, layoutLogicalBounds.Top * dpi, layoutLogicalBounds.Right * dpi, layoutLogicalBounds.Bottom * dpi)
            Dim ringMetrics As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim ringInset As Single = Math.Max(0.0F, ringMetrics.RingPathInsetPx)
            Dim insetBounds As New SKRect(layoutPixelBounds.Left + ringInset, layoutPixelBounds.Top + ringInset, layoutPixelBounds.Right - ringInset, layoutPixelBounds.Bottom - ringInset)
            If insetBounds.Width > 1.0F AndAlso insetBounds.Height > 1.0F Then
                Return PixelSnap.SnapRectHalf(insetBounds)
            End If
        End If

        Dim layoutDpi As Single = PixelSnap.SafeDpi(metricDpi)
        Dim contentRect As SKRect = InputLayoutPrimitives.ComputeInputContentRect(rBase, layoutDpi, False, 0.0F)
        Return InputLayoutPrimitives.ComputeTextBoundsForRightIcon(contentRect, layoutDpi, 32.0F, 0.0F, 4.0F)
    End Function

    ''' <summary>
    ''' Shows "Select..." when nothing is selected. The colour is resolved from the real selected
    ''' text, not from the placeholder.
    ''' </summary>
    Private Sub DrawText(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rBase As SKRect, dpi As Single, metricDpi As Single)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        Dim it As IMASInputTheme = ctx.InputTheme
        If it Is Nothing Then Return
        Dim textBounds As SKRect = ResolveTextContentBoundsPx(rBase, dpi, metricDpi)

        Dim currentText As String = SelectedText
        Dim displayText As String = If(String.IsNullOrEmpty(currentText), "Select...", currentText)
        Dim textColor As SKColor = TypographyTextPrimitives.ResolveInputLikeTextColor(it, Not Enabled, currentText)

        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, displayText, textBounds, dpi, DRAVOLIOTextStyle.SelectionText, textColor, DRAVOLIOTextAlign.Left, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Rebinding the same services does nothing. A change closes the popup first, while the old
    ''' services can still resolve the runtime that owns it.
    ''' </summary>
    Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
        If Object.ReferenceEquals(_comboRuntimeServices, services) Then Return
        CloseDropdownSafe()
        _comboRuntimeServices = services
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Keyboard focus is accepted only while the control is both visible and enabled.
    ''' </summary>
    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return Visible AndAlso Enabled
    End Function

    ''' <summary>
    ''' Disabling closes the popup and clears all input state. Re-enabling only repaints.
    ''' </summary>
    Protected Overrides Sub OnEnabledChanged()
        MyBase.OnEnabledChanged()
        If Not Enabled Then
            CloseDropdownSafe()
            ResetInputAll()
        End If
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Hiding closes the popup and clears all input state, matching what disabling does.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged()
        MyBase.OnVisibleChanged()
        If Not Visible Then
            CloseDropdownSafe()
            ResetInputAll()
        End If
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnGotKeyboardFocus()
        MyBase.OnGotKeyboardFocus()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Losing keyboard focus closes an open popup. Otherwise it clears the pressed state and stops
    ''' the pulse, but keeps hover.
    ''' </summary>
    Protected Overrides Sub OnLostKeyboardFocus()
        MyBase.OnLostKeyboardFocus()
        If _isDropdownOpen Then
            CloseDropdownSafe()
            Return
        End If
        _pressed = False
        StopPressPulse(False)
        InvalidateVisual()
    End Sub
End Class
End Namespace
