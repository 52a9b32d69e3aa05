' Holds the state and construction of the drop-down list popup content. The constructor checks the
' items, layout builder and theme context, clamps the initial selection and defers its reveal to
' the first render, creates the painters and scroll adapter, and resolves the component contract.
' The item list and callbacks are held by reference and read on every render and input event. The
' owner can push a new selection later through SyncSelectedIndexFromOwner. Most mutable fields are
' layout and interaction state that the rendering and input partials refresh.
Imports Privarex.UI.Architecture
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.Theming
Imports Privarex.UI.Virtualization
Imports SkiaSharp

Namespace Components.ListPopup
    Partial Friend NotInheritable Class DRAVOLIODropDownListFloatContent

        ''' <summary>
        ''' Receives the contract, the integer surface size, the DPI and the item count; the
        ''' returned metrics supply the row height and the rows, items and track rectangles.
        ''' </summary>
        Friend Delegate Function MetricsBuilder(ByVal contract As DRAVOLIOResolvedComponentContract,
                                                ByVal surfaceW As Integer,
                                                ByVal surfaceH As Integer,
                                                ByVal dpi As Single,
                                                ByVal totalItems As Integer) As ListPopupLayout.Metrics

        Private ReadOnly _contract As DRAVOLIOResolvedComponentContract
        ''' <summary>
        ''' Held by reference, so changes in count appear at the next render through the
        ''' item-collection revision.
        ''' </summary>
        Private ReadOnly _items As IList(Of String)
        Private ReadOnly _onChoose As Action(Of Integer, String)
        Private ReadOnly _onOpened As Action
        Private ReadOnly _onClosed As Action
        Private ReadOnly _layoutBuilder As MetricsBuilder
        Private ReadOnly _contextProvider As Func(Of DRAVOLIOThemeContext)
        Private ReadOnly _fallbackCtx As DRAVOLIOThemeContext
        Private ReadOnly _rowPainter As ListRowPainter
        Private ReadOnly _frameSurface As DRAVOLIOSurfaceFramePainter
        ''' <summary>
        ''' Not ReadOnly because it can be created late by rendering and is cleared by Dispose.
        ''' </summary>
        Private _scroll As SkiaScrollAdapter
        Private ReadOnly _shadowPainter As New DRAVOLIOShadowPainter()
        Private ReadOnly _virtualization As New DRAVOLIOLinearVirtualizationConsumerCoordinator()
        Private _session As IMASFloatSession
        Private _isOverScrollbar As Boolean
        Private _hoverIndex As Integer = -1
        ''' <summary>
        ''' -1 means no selection; an index is in range when set but can fall out of range if the
        ''' list later shrinks.
        ''' </summary>
        Private _selectedIndex As Integer
        ''' <summary>
        ''' Bounds in host pixels from the last render; input converts pointer positions with them.
        ''' </summary>
        Private _lastBounds As SKRect
        Private _metrics As ListPopupLayout.Metrics
        Private _rowsHost As SKRect = SKRect.Empty
        Private _itemsArea As SKRect = SKRect.Empty
        Private _scrollTrack As SKRect = SKRect.Empty
        Private _disposed As Boolean
        Private _scrollDragging As Boolean
        Private _scrollCtx As DRAVOLIOThemeContext
        ''' <summary>
        ''' NaN means no pending offset restore.
        ''' </summary>
        Private _pendingScrollOffset As Single = Single.NaN
        Private _pendingEnsureSelectedVisible As Boolean
        Private _lastVirtualizationPlan As DRAVOLIOVirtualizationRealizationPlan
        ''' <summary>
        ''' Starts at 1 and changes only when the item count changes.
        ''' </summary>
        Private _itemCollectionRevision As Integer
        Private _knownItemCount As Integer
        Private _openedRaised As Boolean
        Private _closedRaised As Boolean
        Private _contentMotionRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' Index -1 with progress 1 is the idle motion state.
        ''' </summary>
        Private _contentMotionIndex As Integer = -1
        Private _contentMotionProgress As Single = 1.0F
        Private _hasContentMotion As Boolean

        Friend Sub New(ByVal items As IList(Of String),
                       ByVal selectedIndex As Integer,
                       ByVal onChoose As Action(Of Integer, String),
                       ByVal onOpened As Action,
                       ByVal onClosed As Action,
                       ByVal layoutBuilder As MetricsBuilder,
                       ByVal ctx As DRAVOLIOThemeContext,
                       Optional ByVal contextProvider As Func(Of DRAVOLIOThemeContext) = Nothing)
            ' The choose, opened and closed callbacks and the context provider may be null; only
            ' these three arguments are required.
            If items Is Nothing Then Throw New ArgumentNullException(NameOf(items))
            If layoutBuilder Is Nothing Then Throw New ArgumentNullException(NameOf(layoutBuilder))
            If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))

            _items = items
            _selectedIndex = NormalizeSelectedIndex(selectedIndex)
            ' The reveal is deferred to rendering because the scroll adapter has no size yet.
            _pendingEnsureSelectedVisible = _selectedIndex >= 0
            _lastVirtualizationPlan = Nothing
            _knownItemCount = Math.Max(0, items.Count)
            _itemCollectionRevision = 1
            _onChoose = onChoose
            _onOpened = onOpened
            _onClosed = onClosed
            _layoutBuilder = layoutBuilder
            _fallbackCtx = ctx
            _contextProvider = contextProvider
            _rowPainter = New ListRowPainter()
            _frameSurface = New DRAVOLIOSurfaceFramePainter()
            ' If creation fails, _scroll stays Nothing and RenderFloat retries through
            ' EnsureScrollForContext.
            _scroll = CreateScroll(ctx)
            _contract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIODropDownListFloatContract))
        End Sub

        ''' <summary>
        ''' Re-clamps the selection, clears hover and requests a one-time reveal on the next render;
        ''' it is ignored after disposal and leaves any running hover motion in place.
        ''' </summary>
        Friend Sub SyncSelectedIndexFromOwner(ByVal selectedIndex As Integer)
            If _disposed Then Return
            _selectedIndex = NormalizeSelectedIndex(selectedIndex)
            _hoverIndex = -1
            _pendingEnsureSelectedVisible = _selectedIndex >= 0
        End Sub

    End Class
End Namespace
