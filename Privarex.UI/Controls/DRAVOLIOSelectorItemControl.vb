' Wraps an internal SelectorItem, which keeps the entries, the selection, hover state and
' painting, in a host control with fluent setters, pointer forwarding and layout measurement. The
' constructor passes InvalidateVisual to the SelectorItem so it can request repaints itself, and
' subscribes to its SelectionChanged so the control can re-raise it under its own sender. Pointer
' overrides filter on disposal, Enabled and button before delegating, and repaint only when the
' SelectorItem reports a change. Size measurement combines the widest entry label with the
' SelectorItem's padding and row settings. Dispose unsubscribes before disposing the SelectorItem,
' and every later entry point checks the _disposed flag.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components
Imports Privarex.UI.Components.Internal.SelectorItem
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Icons
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Controls

    Public NotInheritable Class DRAVOLIOSelectorItemControl
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Created once in the constructor and never replaced, so every member can use it without a
        ''' null check; the wheel overrides check it anyway.
        ''' </summary>
        Private ReadOnly _selectorItem As SelectorItem
        ''' <summary>
        ''' Shared by all instances, so the default icon catalog is registered at most once per
        ''' process, by whichever control attaches first.
        ''' </summary>
        Private Shared _iconsRegistered As Boolean
        Private _disposed As Boolean
        ''' <summary>
        ''' Resolved in the shared initializer, so resolution runs once for the type, before the
        ''' first instance is built.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOSelectorItemControl))

        Public Event SelectionChanged As EventHandler

        Public Sub New()
            MyBase.New()
            Me.Name = "DRAVOLIOSelectorItem"
            ' The SelectorItem receives the repaint callback directly, so its own state changes
            ' can invalidate the control without going through these wrappers.
            _selectorItem = New SelectorItem(AddressOf InvalidateVisual)
            AddHandler _selectorItem.SelectionChanged, AddressOf SelectorItem_SelectionChanged
        End Sub

        Public Shared Function Create() As DRAVOLIOSelectorItemControl
            Return New DRAVOLIOSelectorItemControl()
        End Function

        Friend Shared Function [Default]() As DRAVOLIOSelectorItemControl
            Return New DRAVOLIOSelectorItemControl()
        End Function

        Public ReadOnly Property Items As IReadOnlyList(Of DRAVOLIOSelectorItemEntry)
            Get
                Return _selectorItem.Items
            End Get
        End Property

        Public ReadOnly Property SelectedIndex As Integer
            Get
                Return _selectorItem.SelectedIndex
            End Get
        End Property

        ''' <summary>
        ''' Gives String.Empty instead of throwing when nothing is selected, the index is out of
        ''' range or the selected entry is Nothing.
        ''' </summary>
        Public ReadOnly Property SelectedId As String
            Get
                Dim index As Integer = _selectorItem.SelectedIndex
                If index < 0 OrElse index >= _selectorItem.Items.Count Then Return String.Empty
                Dim item As DRAVOLIOSelectorItemEntry = _selectorItem.Items(index)
                Return If(item Is Nothing, String.Empty, item.Id)
            End Get
        End Property

        Public ReadOnly Property SelectedItem As DRAVOLIOSelectorItemEntry
            Get
                Dim index As Integer = _selectorItem.SelectedIndex
                If index < 0 OrElse index >= _selectorItem.Items.Count Then Return Nothing
                Return _selectorItem.Items(index)
            End Get
        End Property

        Public ReadOnly Property SurfaceVisible As Boolean
            Get
                Return _selectorItem.SurfaceVisible
            End Get
        End Property

        Friend Function SetBounds(bounds As SKRect) As DRAVOLIOSelectorItemControl
            SetLocalLayoutBoundsInternal(bounds)
            Return Me
        End Function

        ''' <summary>
        ''' Converts origin plus size to edges: (10, 20, 100, 30) becomes left 10, top 20, right
        ''' 110, bottom 50.
        ''' </summary>
        Friend Function SetBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOSelectorItemControl
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
            Return Me
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOSelectorItemControl
            Return SetBounds(bounds)
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOSelectorItemControl
            Return SetBounds(x, y, width, height)
        End Function

        ''' <summary>
        ''' The whole item list is handed to the SelectorItem, which decides what happens to the
        ''' current selection.
        ''' </summary>
        Public Function WithItems(items As IEnumerable(Of DRAVOLIOSelectorItemEntry)) As DRAVOLIOSelectorItemControl
            _selectorItem.SetItems(items)
            Return Me
        End Function

        Public Function AddItem(item As DRAVOLIOSelectorItemEntry) As DRAVOLIOSelectorItemControl
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            _selectorItem.AddItem(item)
            Return Me
        End Function

        Public Function AddItem(id As String,
                                label As String,
                                count As Integer,
                                glyph As DRAVOLIOSelectorItemGlyphKind,
                                accent As SKColor) As DRAVOLIOSelectorItemControl
            ' The final constructor argument is left as Nothing for entries built from these
            ' parts.
            Return AddItem(New DRAVOLIOSelectorItemEntry(id, label, count, glyph, accent, Nothing))
        End Function

        Public Function ClearItems() As DRAVOLIOSelectorItemControl
            _selectorItem.ClearItems()
            Return Me
        End Function

        Public Function WithSelectedIndex(index As Integer) As DRAVOLIOSelectorItemControl
            ' -1 is allowed and clears the selection; the upper bound is checked against the
            ' current count, so items must be added before an index is chosen.
            If index < -1 OrElse index >= _selectorItem.Items.Count Then
                Throw New ArgumentOutOfRangeException(NameOf(index), "Selected index is outside the selector item range.")
            End If

            _selectorItem.SelectedIndex = index
            Return Me
        End Function

        ''' <summary>
        ''' The id is trimmed and compared ignoring case, and the first match wins: " Alpha "
        ''' selects an entry whose Id is "alpha". An empty or all-blank id, or one that matches no
        ''' entry, throws instead of leaving the selection as it was.
        ''' </summary>
        Public Function WithSelectedId(id As String) As DRAVOLIOSelectorItemControl
            Dim normalizedId As String = If(id, String.Empty).Trim()
            If normalizedId.Length = 0 Then
                Throw New ArgumentException("Selector item id cannot be empty.", NameOf(id))
            End If

            For index As Integer = 0 To _selectorItem.Items.Count - 1
                Dim item As DRAVOLIOSelectorItemEntry = _selectorItem.Items(index)
                If item IsNot Nothing AndAlso String.Equals(item.Id, normalizedId, StringComparison.OrdinalIgnoreCase) Then
                    _selectorItem.SelectedIndex = index
                    Return Me
                End If
            Next

            Throw New ArgumentException("Selector item id was not found.", NameOf(id))
        End Function

        Public Function ClearSelection() As DRAVOLIOSelectorItemControl
            _selectorItem.SelectedIndex = -1
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithOuterPadding(value As Single) As DRAVOLIOSelectorItemControl
            ' These layout setters only repaint, yet OuterPadding, ContentPadX and the row heights
            ' also feed MeasureIntrinsicSize.
            _selectorItem.OuterPadding = value
            InvalidateVisual()
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithContentPaddingX(value As Single) As DRAVOLIOSelectorItemControl
            _selectorItem.ContentPadX = value
            InvalidateVisual()
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithRowHeight(preferredDp As Single) As DRAVOLIOSelectorItemControl
            ' Uses a 36 to 50 dp band, so WithRowHeight(40) stores preferred 40, minimum 36 and
            ' maximum 50.
            Return WithRowHeight(preferredDp, 36.0!, 50.0!)
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithRowHeight(preferredDp As Single, minDp As Single, maxDp As Single) As DRAVOLIOSelectorItemControl
            ' The three values are stored as given; nothing here checks that min ≤ preferred ≤
            ' max.
            _selectorItem.ChipPreferredRowDp = preferredDp
            _selectorItem.ChipMinRowDp = minDp
            _selectorItem.ChipMaxRowDp = maxDp
            InvalidateVisual()
            Return Me
        End Function

        Public Function WithSurfaceVisible(value As Boolean) As DRAVOLIOSelectorItemControl
            _selectorItem.SurfaceVisible = value
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Show, Hide, Enable, Disable and the With variants only set the inherited properties;
        ''' Enabled also gates the pointer overrides below.
        ''' </summary>
        Public Function Show() As DRAVOLIOSelectorItemControl
            Visible = True
            Return Me
        End Function

        Public Function Hide() As DRAVOLIOSelectorItemControl
            Visible = False
            Return Me
        End Function

        Public Function Enable() As DRAVOLIOSelectorItemControl
            Enabled = True
            Return Me
        End Function

        Public Function Disable() As DRAVOLIOSelectorItemControl
            Enabled = False
            Return Me
        End Function

        Public Function WithVisible(value As Boolean) As DRAVOLIOSelectorItemControl
            Visible = value
            Return Me
        End Function

        Public Function WithEnabled(value As Boolean) As DRAVOLIOSelectorItemControl
            Enabled = value
            Return Me
        End Function

        Friend Function OnSelectionChanged(handler As EventHandler) As DRAVOLIOSelectorItemControl
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler Me.SelectionChanged, handler
            Return Me
        End Function

        Friend Function OnSelectionChanged(handler As Action(Of DRAVOLIOSelectorItemControl)) As DRAVOLIOSelectorItemControl
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            ' Wraps the handler in a lambda that passes this control, so the event sender and
            ' arguments are not forwarded.
            AddHandler Me.SelectionChanged, Sub(sender, e) handler(Me)
            Return Me
        End Function

        Friend Function OnSelectedIdChanged(handler As Action(Of String)) As DRAVOLIOSelectorItemControl
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            ' SelectedId is read when the event fires, so after ClearSelection the handler
            ' receives String.Empty.
            AddHandler Me.SelectionChanged, Sub(sender, e) handler(Me.SelectedId)
            Return Me
        End Function

        Protected Overrides Sub OnAttached()
            MyBase.OnAttached()
            ' The flag is set before the attempt, so a registration that throws is swallowed and
            ' not tried again by later attaches.
            If Not _iconsRegistered Then
                _iconsRegistered = True
                Try
                    DRAVOLIOSvgProjectIconProvider.RegisterDefaultCatalog()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing)
                End Try
            End If
        End Sub

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            ' After disposal nothing is painted, because the SelectorItem has already been
            ' disposed.
            If _disposed Then Return
            _selectorItem.Render(canvas, ctx, pixelBounds)
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            ' Disabled controls ignore hover, press, release and wheel input; leave and cancel
            ' still run so any state held in the SelectorItem can be cleared.
            If _disposed OrElse Not Me.Enabled Then Return
            If _selectorItem.OnMouseMove(ctx, ptPx) Then InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If _disposed OrElse Not Me.Enabled Then Return False
            Dim normalizedButton As Integer = NormalizeButton(button)
            ' Only raw values that normalize to 0 reach the SelectorItem; every other value
            ' returns False here.
            If normalizedButton <> 0 Then Return False
            Return _selectorItem.OnMouseDown(ctx, ptPx, normalizedButton)
        End Function

        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If _disposed OrElse Not Me.Enabled Then Return False
            If NormalizeButton(button) <> 0 Then Return False
            Return _selectorItem.OnMouseUp(ctx, ptPx)
        End Function

        ''' <summary>
        ''' Answers whether the wheel is wanted at this point; CanHandlePointerWheel adds the delta
        ''' so the SelectorItem can refuse a specific direction.
        ''' </summary>
        Friend Overrides Function WantsPointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            If _disposed OrElse Not Me.Enabled Then Return False
            Return _selectorItem IsNot Nothing AndAlso _selectorItem.WantsMouseWheel(ctx, ptPx)
        End Function

        Friend Overrides Function CanHandlePointerWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint) As Boolean
            If _disposed OrElse Not Me.Enabled Then Return False
            Return _selectorItem IsNot Nothing AndAlso _selectorItem.CanHandleMouseWheel(ctx, ptPx, delta)
        End Function

        Protected Overrides Sub OnMouseWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint)
            If _disposed OrElse Not Me.Enabled Then Return
            If _selectorItem.OnMouseWheel(ctx, ptPx, delta) Then InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            If _disposed Then Return
            If _selectorItem.OnMouseLeave() Then InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            If _disposed Then Return
            If _selectorItem.OnMouseCancel() Then InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            ' Losing host focus is handled like a pointer cancel, so state held from a press or
            ' hover does not persist.
            OnMouseCancel(ctx)
        End Sub

        Private Sub SelectorItem_SelectionChanged(sender As Object, e As EventArgs)
            ' Events raised by the SelectorItem during or after disposal are not passed on to
            ' subscribers.
            If _disposed Then Return
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Both layout queries build the same size context and run the full measure, keeping either
        ''' DesiredSize or MinSize.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Dim sizeContext As DRAVOLIOSizeContext = CreateSizeContext(context)
            Return MeasureIntrinsicSize(sizeContext, SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Dim sizeContext As DRAVOLIOSizeContext = CreateSizeContext(context)
            Return MeasureIntrinsicSize(sizeContext, SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Desired size comes from the label widths, minimum size from the minimum row height and
        ''' outer padding, and the maximum is unbounded on both axes. The content inset follows
        ''' OuterPadding and the overflow inset changes with SurfaceVisible, so toggling the surface
        ''' can change the measured result.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim desiredSize As SKSize = ResolveIntrinsicDesiredSize(sizeContext)
            Dim minSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveSelectorItemMinimumSize(_selectorItem.ChipMinRowDp, _selectorItem.OuterPadding)

            Return DRAVOLIOSizeResolver.FromMeasured(
                desiredSize,
                minSize,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                sizeContext,
                True,
                True,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateSelectorItemContentInset(_selectorItem.OuterPadding),
                DRAVOLIOIntrinsicControlSizeMetrics.CreateSelectorItemVisualOverflowInset(_selectorItem.SurfaceVisible),
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Private Function ResolveIntrinsicDesiredSize(context As DRAVOLIOSizeContext) As SKSize
            Dim maxLabelWidth As Single = 0.0!

            ' Nothing entries are skipped here, but ItemCount is passed on as is, so whether they
            ' count toward rows depends on the SelectorItem.
            For Each item As DRAVOLIOSelectorItemEntry In _selectorItem.Items
                If item Is Nothing Then Continue For
                ' Each label is measured in the Body style with unlimited width, so a long label
                ' yields its full single-run width rather than a wrapped one.
                Dim measure As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.Measure(
                    context.IntegrationContext,
                    item.Label,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                    Single.PositiveInfinity,
                    False)
                ' Negative widths are clamped to 0; with no items maxLabelWidth stays 0 and only
                ' the padding and row values shape the result.
                maxLabelWidth = Math.Max(maxLabelWidth, Math.Max(0.0!, measure.Size.Width))
            Next

            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveSelectorItemDesiredSize(
                _selectorItem.ItemCount,
                maxLabelWidth,
                context.AvailableSize.Width,
                _selectorItem.OuterPadding,
                _selectorItem.ContentPadX,
                _selectorItem.ChipPreferredRowDp)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' Without a measure context, sizing assumes unlimited space, default density and a
            ' scale of 1.
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(
                    New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                    DRAVOLIOControlDensity.Default,
                    1.0!,
                    Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        Private Shared Function NormalizeButton(button As Integer) As Integer
            ' Maps raw button values: negatives give -1; 0, 1 and exactly 1 << 20 give 0. Other
            ' values give -1 when bit 21 is set, else 0 when bit 20 is set, else -1; so 2 gives -1
            ' and (1 << 20) Or 4 gives 0.
            Select Case button
                Case Is < 0 : Return -1
                Case 1 << 20 : Return 0
                Case 0, 1 : Return 0
                Case Else
                    If (button And (1 << 21)) <> 0 Then Return -1
                    If (button And (1 << 20)) <> 0 Then Return 0
                    Return -1
            End Select
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' A second Dispose skips the cleanup but still forwards to the base class.
            If _disposed Then
                MyBase.Dispose(disposing)
                Return
            End If
            ' Set before cleanup, so input, render and event forwarding stop even if the steps
            ' below throw.
            _disposed = True

            If disposing Then
                Try
                    ' The event is detached first, so anything the SelectorItem raises while
                    ' disposing is not forwarded; each step swallows its own exception so the next
                    ' step and the base call still run.
                    RemoveHandler _selectorItem.SelectionChanged, AddressOf SelectorItem_SelectionChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
                End Try
                Try
                    _selectorItem.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOSelectorItemControl
            ' The size intent set here is the SizeIntent that the layout queries pass to
            ' MeasureIntrinsicSize.
            SetSize(sizeIntent)
            Return Me
        End Function

    End Class

End Namespace
