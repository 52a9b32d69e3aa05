' Defines the dual-list transfer control: its item lists, public properties, fluent configuration
' methods, intrinsic sizing and the top-level render pass. Items live in two string lists,
' available and selected, each with its own filter, selected index and scroll offset; changes
' route into the class's selection and move helpers, which raise SelectionChanged and
' ItemsTransferred. Render builds a layout plan, paints the card and title, then ResolveRects
' splits the body into two panels and a rail before those are painted. The rectangles, plan and
' dpi captured during Render are what later pointer hit tests read.
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports SkiaSharp
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Architecture
Imports DRAVOLIOMotionTokenId = Privarex.UI.Motion.DRAVOLIOMotionTokenId
Imports DRAVOLIOMotionTimelineRunner = Privarex.UI.Motion.DRAVOLIOMotionTimelineRunner

Namespace Components
    ''' <summary>
    ''' Dual-list selection component for composing two item sets.
    ''' </summary>
    Partial Public NotInheritable Class DRAVOLIOTransferList
        Inherits DRAVOLIOControlBase
        Implements Privarex.UI.Composition.IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Stores transfer list hit rows.
        ''' </summary>
        Private Structure RowHit
            ''' <summary>
            ''' Initializes a transfer row hit.
            ''' </summary>
            Friend Sub New(ByVal isLeftList As Boolean, ByVal rowIndex As Integer)
                ' LeftList is filled from the hit test's available-panel flag, so it marks the
                ' available panel even where right-to-left layout puts that panel on the right;
                ' Index is the full-list item index, with -1 meaning no row.
                Me.LeftList = isLeftList
                Me.Index = rowIndex
            End Sub

            ''' <summary>
            ''' Gets a value indicating whether the row belongs to the left list.
            ''' </summary>
            Friend LeftList As Boolean
            ''' <summary>
            ''' Gets the item index of the row.
            ''' </summary>
            Friend Index As Integer
        End Structure

        ''' <summary>
        ''' Identifies transfer list toolbar actions.
        ''' </summary>
        Private Enum TransferAction
            ''' <summary>
            ''' Identifies the None transfer list action.
            ''' </summary>
            None
            ''' <summary>
            ''' Identifies the AddOne transfer list action.
            ''' </summary>
            AddOne
            ''' <summary>
            ''' Identifies the AddAll transfer list action.
            ''' </summary>
            AddAll
            ''' <summary>
            ''' Identifies the RemoveOne transfer list action.
            ''' </summary>
            RemoveOne
            ''' <summary>
            ''' Identifies the RemoveAll transfer list action.
            ''' </summary>
            RemoveAll
        End Enum

        ''' <summary>
        ''' Resolved once for the type; the focus queries and the card surface painter use it.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTransferList))

        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' The two lists are never replaced, only cleared and refilled, so the read-only views
        ''' handed out keep tracking them.
        ''' </summary>
        Private ReadOnly _available As New List(Of String)()
        Private ReadOnly _selected As New List(Of String)()
        Private _title As String = "Transfer list"
        Private _availableTitle As String = "Available"
        Private _selectedTitle As String = "Selected"
        ''' <summary>
        ''' Filters start empty, which matches every item.
        ''' </summary>
        Private _availableFilterText As String = String.Empty
        Private _selectedFilterText As String = String.Empty
        ''' <summary>
        ''' Which panel receives typed filter text; a press inside a panel sets it, and it starts on
        ''' the available panel.
        ''' </summary>
        Private _activeAvailablePanel As Boolean = True
        ''' <summary>
        ''' Selected indexes are full-list positions with -1 for none; the selection helpers keep at
        ''' most one of the two non-negative.
        ''' </summary>
        Private _availableSelectedIndex As Integer = -1
        Private _selectedSelectedIndex As Integer = -1
        ''' <summary>
        ''' Scroll offsets used as the first row into each panel's filtered row list; each resets to
        ''' 0 when its panel's filter changes.
        ''' </summary>
        Private _availableTopIndex As Integer = 0
        Private _selectedTopIndex As Integer = 0
        ''' <summary>
        ''' Hover and press state written by the pointer handlers and read while painting.
        ''' </summary>
        Private _hoverRow As New RowHit(False, -1)
        Private _pressedRow As New RowHit(False, -1)
        Private _hoverAction As TransferAction = TransferAction.None
        Private _pressedAction As TransferAction = TransferAction.None
        Private _leftPanelRect As SKRect = SKRect.Empty
        Private _rightPanelRect As SKRect = SKRect.Empty
        Private _railRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Plan and dpi from the most recent Render, reused by row hit testing between frames.
        ''' </summary>
        Private _lastLayoutPlan As DRAVOLIOTransferListLayoutPlan = Nothing
        ''' <summary>
        ''' Panel rects from ResolveRects, assigned by role rather than by side.
        ''' </summary>
        Private _availablePanelRect As SKRect = SKRect.Empty
        Private _selectedPanelRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Search box rects recorded by DrawPanel each frame.
        ''' </summary>
        Private _availableSearchRect As SKRect = SKRect.Empty
        Private _selectedSearchRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Button rects recorded by the rail drawing and tested by HitTestAction.
        ''' </summary>
        Private _addOneRect As SKRect = SKRect.Empty
        Private _addAllRect As SKRect = SKRect.Empty
        Private _removeOneRect As SKRect = SKRect.Empty
        Private _removeAllRect As SKRect = SKRect.Empty
        Private _lastDpi As Single = 1.0F

        ''' <summary>
        ''' Creates a transfer list from optional available and selected items.
        ''' </summary>
        Public Shared Function Create(Optional ByVal availableItems As IEnumerable(Of String) = Nothing, Optional ByVal selectedItems As IEnumerable(Of String) = Nothing) As DRAVOLIOTransferList
            ' Items are loaded without events, since nothing can have subscribed to a list that
            ' was just created.
            Dim component As New DRAVOLIOTransferList()
            component.SetItemsInternal(availableItems, selectedItems, False)
            Return component
        End Function

#Region "Properties"
        ''' <summary>
        ''' Gets or sets the transfer list heading.
        ''' </summary>
        Public Property Title As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                ' The title is normalized with a fallback, and an ordinal comparison skips no-op
                ' sets so an unchanged title costs no layout refresh.
                Dim nextTitle As String = DRAVOLIOTransferListPolicy.NormalizeTitle(value, "Transfer list")
                If String.Equals(_title, nextTitle, StringComparison.Ordinal) Then Return
                _title = nextTitle
                ' Title text can change the measured size, so a layout refresh is requested before
                ' the repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.Title")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the available panel title.
        ''' </summary>
        Public Property AvailableTitle As String
            Get
                Return _availableTitle
            End Get
            Set(ByVal value As String)
                ' Same pattern as Title, with its own fallback text.
                Dim nextTitle As String = DRAVOLIOTransferListPolicy.NormalizeTitle(value, "Available")
                If String.Equals(_availableTitle, nextTitle, StringComparison.Ordinal) Then Return
                _availableTitle = nextTitle
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.AvailableTitle")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the selected panel title.
        ''' </summary>
        Public Property SelectedTitle As String
            Get
                Return _selectedTitle
            End Get
            Set(ByVal value As String)
                ' Same pattern as Title, with its own fallback text.
                Dim nextTitle As String = DRAVOLIOTransferListPolicy.NormalizeTitle(value, "Selected")
                If String.Equals(_selectedTitle, nextTitle, StringComparison.Ordinal) Then Return
                _selectedTitle = nextTitle
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.SelectedTitle")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the available item filter text.
        ''' </summary>
        Public Property AvailableFilterText As String
            Get
                Return _availableFilterText
            End Get
            Set(ByVal value As String)
                ' Filters are normalized like item text; a change scrolls the panel back to its
                ' first row and only repaints, with no layout refresh and no SelectionChanged.
                Dim nextFilter As String = DRAVOLIOTransferListPolicy.NormalizeItem(value)
                If String.Equals(_availableFilterText, nextFilter, StringComparison.Ordinal) Then Return
                _availableFilterText = nextFilter
                _availableTopIndex = 0
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the selected item filter text.
        ''' </summary>
        Public Property SelectedFilterText As String
            Get
                Return _selectedFilterText
            End Get
            Set(ByVal value As String)
                ' Mirror of the available filter setter for the selected panel.
                Dim nextFilter As String = DRAVOLIOTransferListPolicy.NormalizeItem(value)
                If String.Equals(_selectedFilterText, nextFilter, StringComparison.Ordinal) Then Return
                _selectedFilterText = nextFilter
                _selectedTopIndex = 0
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Gets available items.
        ''' </summary>
        Public ReadOnly Property AvailableItems As IReadOnlyList(Of String)
            Get
                ' A new read-only wrapper over the live list on each call: callers cannot change
                ' it, but it reflects later moves.
                Return New ReadOnlyCollection(Of String)(_available)
            End Get
        End Property

        ''' <summary>
        ''' Gets selected items.
        ''' </summary>
        Public ReadOnly Property SelectedItems As IReadOnlyList(Of String)
            Get
                Return New ReadOnlyCollection(Of String)(_selected)
            End Get
        End Property

        ''' <summary>
        ''' Gets the available item count.
        ''' </summary>
        Public ReadOnly Property AvailableCount As Integer
            Get
                Return _available.Count
            End Get
        End Property

        ''' <summary>
        ''' Gets the selected item count.
        ''' </summary>
        Public ReadOnly Property SelectedCount As Integer
            Get
                Return _selected.Count
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the selected item in available.
        ''' </summary>
        Public Property AvailableSelectedIndex As Integer
            Get
                Return _availableSelectedIndex
            End Get
            Set(ByVal value As Integer)
                ' Routed through SetAvailableSelection: the value is clamped, clears the other
                ' panel's selection, and raises SelectionChanged only when the index changes.
                SetAvailableSelection(value, True)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the selected item in selected.
        ''' </summary>
        Public Property SelectedSelectedIndex As Integer
            Get
                Return _selectedSelectedIndex
            End Get
            Set(ByVal value As Integer)
                ' Routed through SetSelectedSelection, with the same clamping, clearing and event
                ' rules.
                SetSelectedSelection(value, True)
            End Set
        End Property
#End Region

#Region "Configuration"
        ''' <summary>
        ''' Replaces the available items.
        ''' </summary>
        Public Function SetAvailableItems(ByVal items As IEnumerable(Of String)) As DRAVOLIOTransferList
            ' Replaces only the available list; the selected list is untouched. Raises only
            ' SelectionChanged, not ItemsTransferred, unlike SetItems.
            _available.Clear()
            _available.AddRange(DRAVOLIOTransferListPolicy.NormalizeItems(items))
            NormalizeSelectionAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.SetAvailableItems")
            InvalidateVisual()
            RaiseSelectionChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Replaces the selected items.
        ''' </summary>
        Public Function SetSelectedItems(ByVal items As IEnumerable(Of String)) As DRAVOLIOTransferList
            _selected.Clear()
            ' Mirror of SetAvailableItems for the selected list, with the same single event.
            _selected.AddRange(DRAVOLIOTransferListPolicy.NormalizeItems(items))
            NormalizeSelectionAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.SetSelectedItems")
            InvalidateVisual()
            RaiseSelectionChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Replaces both panel item sets at once.
        ''' </summary>
        Public Function SetItems(ByVal availableItems As IEnumerable(Of String), ByVal selectedItems As IEnumerable(Of String)) As DRAVOLIOTransferList
            ' Unlike the single-list setters, this raises both SelectionChanged and
            ' ItemsTransferred.
            SetItemsInternal(availableItems, selectedItems, True)
            Return Me
        End Function

        ''' <summary>
        ''' Adds an available item.
        ''' </summary>
        Public Function AddAvailableItem(ByVal text As String) As DRAVOLIOTransferList
            Dim normalized As String = DRAVOLIOTransferListPolicy.NormalizeItem(text)
            ' Text that is empty after normalization, or a list already at 512 items, is dropped
            ' silently; adding raises no events in either case.
            If normalized.Length = 0 OrElse _available.Count >= 512 Then Return Me
            _available.Add(normalized)
            NormalizeSelectionAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.AddAvailableItem")
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Adds available items.
        ''' </summary>
        Public Function AddAvailableItems(ByVal items As IEnumerable(Of String)) As DRAVOLIOTransferList
            If items Is Nothing Then Return Me
            For Each item As String In items
                ' Each item passes through the same checks, so items beyond the cap are dropped
                ' one at a time.
                AddAvailableItem(item)
            Next

            Return Me
        End Function

        ''' <summary>
        ''' Moves the selected available item to the target list.
        ''' </summary>
        Public Function MoveSelectedToTarget() As DRAVOLIOTransferList
            ' MoveOne does nothing when no available item is selected.
            MoveOne(_available, _selected, _availableSelectedIndex, True)
            Return Me
        End Function

        ''' <summary>
        ''' Moves the selected target item back to the available list.
        ''' </summary>
        Public Function MoveTargetToAvailable() As DRAVOLIOTransferList
            ' MoveOne does nothing when no selected-panel item is chosen.
            MoveOne(_selected, _available, _selectedSelectedIndex, False)
            Return Me
        End Function

        ''' <summary>
        ''' Moves all available items to the target list.
        ''' </summary>
        Public Function MoveAllToTarget() As DRAVOLIOTransferList
            ' MoveAll moves as many items as the 512-item cap on the target allows.
            MoveAll(_available, _selected, True)
            Return Me
        End Function

        ''' <summary>
        ''' Moves all target items back to the available list.
        ''' </summary>
        Public Function MoveAllToAvailable() As DRAVOLIOTransferList
            MoveAll(_selected, _available, False)
            Return Me
        End Function

        ''' <summary>
        ''' Clears both item collections.
        ''' </summary>
        Public Function ClearItems() As DRAVOLIOTransferList
            ' Returns early when both lists are already empty, so no events are raised.
            If _available.Count = 0 AndAlso _selected.Count = 0 Then Return Me
            _available.Clear()
            _selected.Clear()
            NormalizeSelectionAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.ClearItems")
            InvalidateVisual()
            RaiseSelectionChangedSafe()
            RaiseItemsTransferredSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Sets the transfer list heading.
        ''' </summary>
        Public Function WithTitle(ByVal value As String) As DRAVOLIOTransferList
            ' Goes through the property setter so the title gets the same normalization and
            ' refresh.
            Title = value
            Return Me
        End Function

        ''' <summary>
        ''' Sets panel titles.
        ''' </summary>
        Public Function WithPanelTitles(ByVal availableTitle As String, ByVal selectedTitle As String) As DRAVOLIOTransferList
            ' Each title goes through its own setter, so each change requests its own layout
            ' refresh.
            Me.AvailableTitle = availableTitle
            Me.SelectedTitle = selectedTitle
            Return Me
        End Function

        ''' <summary>
        ''' Fluently replaces the available item collection.
        ''' </summary>
        Public Function WithAvailableItems(ByVal items As IEnumerable(Of String)) As DRAVOLIOTransferList
            Return SetAvailableItems(items)
        End Function

        ''' <summary>
        ''' Fluently replaces the selected item collection.
        ''' </summary>
        Public Function WithSelectedItems(ByVal items As IEnumerable(Of String)) As DRAVOLIOTransferList
            Return SetSelectedItems(items)
        End Function

        ''' <summary>
        ''' Sets the available item filter text.
        ''' </summary>
        Public Function WithAvailableFilter(ByVal value As String) As DRAVOLIOTransferList
            AvailableFilterText = value
            Return Me
        End Function

        ''' <summary>
        ''' Sets the selected item filter text.
        ''' </summary>
        Public Function WithSelectedFilter(ByVal value As String) As DRAVOLIOTransferList
            SelectedFilterText = value
            Return Me
        End Function

        ''' <summary>
        ''' Clears both filter inputs.
        ''' </summary>
        Public Function ClearFilters() As DRAVOLIOTransferList
            ' Through the setters, each filter that was non-empty also resets its panel's scroll
            ' offset.
            AvailableFilterText = String.Empty
            SelectedFilterText = String.Empty
            Return Me
        End Function

        ''' <summary>
        ''' Sets the selected available item by index.
        ''' </summary>
        Public Function SelectAvailableIndex(ByVal index As Integer) As DRAVOLIOTransferList
            ' Through the property, so SelectionChanged is raised when the index changes.
            AvailableSelectedIndex = index
            Return Me
        End Function

        ''' <summary>
        ''' Sets the selected target item by index.
        ''' </summary>
        Public Function SelectSelectedIndex(ByVal index As Integer) As DRAVOLIOTransferList
            SelectedSelectedIndex = index
            Return Me
        End Function

        ''' <summary>
        ''' Fluently applies size intent state.
        ''' </summary>
        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOTransferList
            Me.SetSize(sizeIntent)
            Return Me
        End Function
#End Region

#Region "Layout"
        ''' <summary>
        ''' Exposes the component's preferred layout size to host layout participation.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(ByVal context As Privarex.UI.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Privarex.UI.Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            ' Preferred and minimum sizes both come from MeasureIntrinsicSize with the current
            ' SizeIntent.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        ''' <summary>
        ''' Exposes the component's minimum layout size to host layout participation.
        ''' </summary>
        Friend Function GetMinLayoutSize(ByVal context As Privarex.UI.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Privarex.UI.Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Converts host layout measurement context into the component sizing context.
        ''' </summary>
        Private Shared Function CreateSizeContext(ByVal context As Privarex.UI.Composition.DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                ' A missing host context falls back to the default context from EnsureContext.
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function
#End Region

#Region "IMASIntrinsicSizeContract"
        ''' <summary>
        ''' Measures the component's intrinsic size before layout.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Preferred 760 by 360, minimum 260 by 220 and maximum width 1180 with unbounded
            ' height, plus a 16-unit inset on every side, are passed to the resolver.
            Dim preferred As New SKSize(760.0F, 360.0F)
            Dim minimum As New SKSize(260.0F, 220.0F)
            Return DRAVOLIOSizeResolver.FromMeasured(preferred, minimum, New SKSize(1180.0F, Single.PositiveInfinity), intent, resolvedContext,
                                               True,
                                               True,
                                               New DRAVOLIOLayoutInset(16.0F, 16.0F, 16.0F, 16.0F),
                                               DRAVOLIOLayoutInset.Empty,
                                               DRAVOLIOLayoutInset.Empty,
                                               False)
        End Function
#End Region

#Region "Rendering"
        ''' <summary>
        ''' Renders the component content onto the host canvas.
        ''' </summary>
        Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal pixelBounds As SKRect)
            ' Nothing is drawn without a canvas, a theme or an area bigger than one pixel each
            ' way.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' Kept for row hit testing between frames.
            _lastDpi = dpi
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            ' The plan is resolved from the theme and snapped bounds and stored so hit testing
            ' uses the same figures.
            Dim plan As DRAVOLIOTransferListLayoutPlan = DRAVOLIOTransferListLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, bounds, SizeIntent, DRAVOLIOTransferListLayoutPlan.Thresholds))
            _lastLayoutPlan = plan
            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

            Dim content As SKRect = PixelSnap.SnapRect(Inset(bounds, plan.ContentInsetPx), dpi)
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return

            DrawTitle(canvas, ctx, content, dpi, plan)
            ' The body starts under the header, and the header gap is added only when there is a
            ' header. Example: content top 20, header 24 and gap 8 give a body top of 52; with no
            ' header it stays 20.
            Dim body As New SKRect(content.Left, content.Top + plan.HeaderHeightPx + If(plan.HeaderHeightPx > 0.0F, plan.HeaderGapPx, 0.0F), content.Right, content.Bottom)
            ' ResolveRects must run before the panels and rail are drawn, because they draw into
            ' the rects it sets and the rail records its buttons from them.
            ResolveRects(body, dpi, plan, DRAVOLIOTransferListPolicy.ResolveRightToLeft())
            DrawPanel(canvas, ctx, _availablePanelRect, dpi, plan, True)
            DrawPanel(canvas, ctx, _selectedPanelRect, dpi, plan, False)
            DrawRail(canvas, ctx, body, dpi, plan)
        End Sub

        ''' <summary>
        ''' Draws the transfer list heading.
        ''' </summary>
        Private Sub DrawTitle(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal content As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan)
            If plan Is Nothing OrElse Not plan.ShowTitle OrElse plan.HeaderHeightPx <= 1.0F Then Return
            Dim titleRect As New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOTransferListPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Resolves panel, rail, and action rects for the configured orientation.
        ''' </summary>
        Private Sub ResolveRects(ByVal body As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan, ByVal isRtl As Boolean)
            ' Every rect is reset first, so a body too small to lay out leaves them all empty and
            ' hit testing finds nothing.
            _leftPanelRect = SKRect.Empty
            _rightPanelRect = SKRect.Empty
            _availablePanelRect = SKRect.Empty
            _selectedPanelRect = SKRect.Empty
            _railRect = SKRect.Empty
            If body.Width <= 1.0F OrElse body.Height <= 1.0F OrElse plan Is Nothing Then Return

            Dim gap As Single = plan.GapPx
            If plan.IsStacked Then
                Dim railHeight As Single = Math.Max(24.0F * dpi, plan.RailHeightPx)
                ' Stacked: the two panels share the height left after the rail and two gaps, and
                ' the rail is at least 24 times dpi tall. Example: body height 400, rail 40, gap
                ' 12 give (400 - 40 - 24) / 2 = 168 per panel.
                Dim panelHeight As Single = Math.Max(24.0F * dpi, (body.Height - railHeight - gap * 2.0F) * 0.5F)
                Dim top As SKRect = PixelSnap.SnapRect(New SKRect(body.Left, body.Top, body.Right, Math.Min(body.Bottom, body.Top + panelHeight)), dpi)
                Dim railTop As Single = top.Bottom + gap
                _railRect = PixelSnap.SnapRect(New SKRect(body.Left, railTop, body.Right, Math.Min(body.Bottom, railTop + railHeight)), dpi)
                Dim bottomTop As Single = _railRect.Bottom + gap
                ' The bottom panel runs to the body bottom, taking up any rounding left by
                ' snapping.
                Dim bottom As SKRect = PixelSnap.SnapRect(New SKRect(body.Left, bottomTop, body.Right, body.Bottom), dpi)
                _leftPanelRect = top
                _rightPanelRect = bottom
                ' In stacked layout the available panel is on top in both text directions.
                _availablePanelRect = top
                _selectedPanelRect = bottom
            Else
                Dim railWidth As Single = Math.Max(28.0F * dpi, plan.RailWidthPx)
                ' Side by side: panels aim for at least 80 times dpi each, and if that overflows
                ' they fall back to a 24 times dpi floor. Example: body 600, rail 48, gap 12 give
                ' 264 each; body 200 gives 64, raised to 80, but 160 + 72 = 232 exceeds 200, so it
                ' falls back to 64.
                Dim panelWidth As Single = Math.Max(80.0F * dpi, (body.Width - railWidth - gap * 2.0F) * 0.5F)
                If panelWidth * 2.0F + railWidth + gap * 2.0F > body.Width Then panelWidth = Math.Max(24.0F * dpi, (body.Width - railWidth - gap * 2.0F) * 0.5F)
                Dim left As SKRect = PixelSnap.SnapRect(New SKRect(body.Left, body.Top, body.Left + panelWidth, body.Bottom), dpi)
                Dim railLeft As Single = left.Right + gap
                _railRect = PixelSnap.SnapRect(New SKRect(railLeft, body.Top, Math.Min(body.Right, railLeft + railWidth), body.Bottom), dpi)
                Dim right As SKRect = PixelSnap.SnapRect(New SKRect(_railRect.Right + gap, body.Top, body.Right, body.Bottom), dpi)
                _leftPanelRect = left
                _rightPanelRect = right
                ' In right-to-left layout the available panel takes the right side and the
                ' selected panel the left.
                _availablePanelRect = If(isRtl, right, left)
                _selectedPanelRect = If(isRtl, left, right)
            End If
        End Sub
#End Region

#Region "Runtime State"
        ''' <summary>
        ''' Selection motion state: runner, panel, from and to indexes, progress and active flag;
        ''' indexes of -1 and progress 1 mean idle.
        ''' </summary>
        Private _transferSelectionRunner As DRAVOLIOMotionTimelineRunner
        Private _transferSelectionPanelAvailable As Boolean
        Private _transferSelectionFromIndex As Integer = -1
        Private _transferSelectionToIndex As Integer = -1
        Private _transferSelectionProgress As Single = 1.0F
        Private _hasTransferSelectionMotion As Boolean
        ''' <summary>
        ''' Pulse state: runner, panel, row index, progress and active flag; index -1 and progress 1
        ''' mean idle.
        ''' </summary>
        Private _transferPulseRunner As DRAVOLIOMotionTimelineRunner
        Private _transferPulsePanelAvailable As Boolean
        Private _transferPulseIndex As Integer = -1
        Private _transferPulseProgress As Single = 1.0F
        Private _hasTransferPulseMotion As Boolean
#End Region

    End Class

End Namespace
