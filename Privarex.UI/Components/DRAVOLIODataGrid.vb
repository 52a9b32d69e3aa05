' Draws a virtualized data grid with SkiaSharp and turns pointer, wheel and keyboard input into
' selection, column resizing, sorting, filtering, grouping and in-cell editing against a bound
' data view. Render rebuilds every layout rectangle on each pass and caches it in the _last*
' fields. Hit testing, menu anchoring, keyboard paging and scroll-to-selection all read those
' cached rectangles, and pointer input is ignored until the scroll adapter exists, which
' EnsureScroll creates during Render. Data changes run inside RunWithPreservedSelection and are
' then followed by NormalizeSelectionAfterDataChange, so the selected row object keeps its
' selection when rows are reordered or filtered. View change notifications reach the UI thread
' through the bound runtime services and are guarded by a generation counter. That counter is
' bumped on rebind, detach and dispose, so posts queued against an old host are discarded.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Windows.Forms
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Input
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Scroll
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports Privarex.UI.Virtualization
Imports SkiaSharp

Namespace Components

    ''' <summary>
    ''' Grid control drawn with SkiaSharp. It owns selection, editing, column menu, resize and
    ''' scroll state. Row data, sorting, filtering, grouping and summaries live in the bound
    ''' DRAVOLIODataView. Row indexes here are visible-row indexes into the current view. Column indexes
    ''' are model indexes into Columns, hidden columns included.
    ''' </summary>
    Public NotInheritable Class DRAVOLIODataGrid
        Inherits DRAVOLIOControlBase
        Implements Privarex.UI.Layout.IMASIntrinsicSizeContract, Privarex.UI.Layout.IMASScrollContentSizeContract,
             IMASLayoutParticipant, IMASControlRuntimeServicesConsumer

        ''' <summary>
        ''' Starting value for _summaryAutoPreparationRowLimit. The summary preparation policy
        ''' receives it and decides whether Automatic footer mode prepares a summary snapshot for
        ''' the current data.
        ''' </summary>
        Private Const DefaultSummaryAutoPreparationSourceRowLimit As Integer = 5000

        ''' <summary>
        ''' Resolved once for the grid type in the shared initializer and handed to the renderer on
        ''' every pass when it draws the surface.
        ''' </summary>
        Private Shared ReadOnly _dataGridContract As Privarex.UI.Architecture.DRAVOLIOResolvedComponentContract =
            Privarex.UI.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIODataGrid))

        ''' <summary>
        ''' Maps between visible row indexes and vertical content offsets. Hit testing,
        ''' scroll-to-row requests and the per-frame realization plan all go through it, so rows are
        ''' only drawn when they overlap the viewport.
        ''' </summary>
        Private ReadOnly _virtualization As New DRAVOLIODataGridVirtualizationCoordinator()
        ''' <summary>
        ''' Holds the horizontal scroll offset of the non-pinned columns. Render feeds it the
        ''' scrollable content width and viewport width, and the overflow cue checks read its offset
        ''' against its maximum.
        ''' </summary>
        Private ReadOnly _horizontalViewport As New DRAVOLIODataGridHorizontalViewport()
        ''' <summary>
        ''' Caches column widths, the pinned leading column count and the resolved column layout. It
        ''' is invalidated whenever the column set, a column width or the view's environment
        ''' changes, because all of these depend on column widths.
        ''' </summary>
        Private ReadOnly _columnViewportCache As New DRAVOLIODataGridColumnViewportCache()
        ''' <summary>
        ''' Detects a double click on the same column resize edge. It is keyed by model column
        ''' index, so two clicks on different edges never count as a double click.
        ''' </summary>
        Private ReadOnly _headerResizeDoubleClick As New DRAVOLIODoubleClickTracker(Of Integer)()
        ''' <summary>
        ''' Detects a double click on the same cell, keyed by the "row:column" string from
        ''' CreateCellDoubleClickKey. A second click on that cell starts an edit.
        ''' </summary>
        Private ReadOnly _cellEditDoubleClick As New DRAVOLIODoubleClickTracker(Of String)()
        ''' <summary>
        ''' Tracks the pointer drag while a column is being resized. It turns horizontal pointer
        ''' movement into a target width that stays inside the minimum and maximum given to Begin.
        ''' </summary>
        Private ReadOnly _columnResize As New DRAVOLIODragResizeController()
        Private _runtimeServices As DRAVOLIOControlRuntimeServices
        ''' <summary>
        ''' Becomes True on the first non-null bind and is never reset. It tells a grid that was
        ''' never hosted, where view changes are applied synchronously, apart from one that lost its
        ''' host, where view changes are reported and dropped.
        ''' </summary>
        Private _hasEverBoundRuntimeServices As Boolean
        ''' <summary>
        ''' A 0/1 flag changed only through Interlocked. It ensures a burst of Changed events queues
        ''' at most one UI post. It is cleared when that post runs, when the post is rejected, or
        ''' when runtime services are dropped.
        ''' </summary>
        Private _pendingDataViewChangedUiPost As Integer
        ''' <summary>
        ''' Bumped on every rebind, detach and dispose. Each queued DataView post captures the value
        ''' current at queue time and does nothing if the value has moved on by the time it runs.
        ''' </summary>
        Private _runtimeServicesGeneration As Long
        ''' <summary>
        ''' Created lazily by EnsureColumnContextMenuService against the float runtime of the
        ''' current services. It is set back to Nothing whenever services change, so the next menu
        ''' is built against the new host.
        ''' </summary>
        Private _columnContextMenuService As DropDownMenuPopupService
        ''' <summary>
        ''' Model index of the column whose context menu is open, or -1 when no menu is open. The
        ''' header renderer receives it so that column stays highlighted while its menu is shown.
        ''' </summary>
        Private _columnMenuColumnIndex As Integer = -1

        Private _view As DRAVOLIODataView
        Private _scroll As SkiaScrollAdapter
        ''' <summary>
        ''' Pixel rectangle of the rows content area from the last Render, excluding the scroll rail
        ''' and the footer. Row hit testing, paging and drag auto-scroll measure against it.
        ''' </summary>
        Private _lastRowsRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Header strip from the last Render. It spans only the rows content width, so the row
        ''' selector gutter and the scroll rail are outside it.
        ''' </summary>
        Private _lastHeaderRect As SKRect = SKRect.Empty
        Private _lastFooterRect As SKRect = SKRect.Empty
        Private _lastRowSelectorHeaderRect As SKRect = SKRect.Empty
        Private _lastRowSelectorRowsRect As SKRect = SKRect.Empty
        Private _lastRowSelectorFooterRect As SKRect = SKRect.Empty
        Private _lastScrollRailRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Column layout from the last Render, holding per-column rectangles indexed by model
        ''' column index plus pinned and viewport information. It is set to Nothing when the view or
        ''' environment changes, so no caller reads rectangles for a different column set.
        ''' </summary>
        Private _lastColumnLayout As DRAVOLIODataGridColumnLayout
        ''' <summary>
        ''' Total width in pixels of all columns as resolved by the viewport cache during the last
        ''' Render. The pinned and scrollable widths are derived from it.
        ''' </summary>
        Private _lastColumnContentWidthPx As Single
        ''' <summary>
        ''' The active cell. The row is a visible-row index into the current view and the column is
        ''' a model column index; -1 means nothing is selected. In Row mode the column is always -1.
        ''' </summary>
        Private _selectedRowIndex As Integer = -1
        Private _selectedColumnIndex As Integer = -1
        ''' <summary>
        ''' The fixed corner of a range selection. The range is the rectangle between the anchor and
        ''' the active cell. It collapses onto the active cell whenever a selection is made without
        ''' extending.
        ''' </summary>
        Private _selectionAnchorRowIndex As Integer = -1
        Private _selectionAnchorColumnIndex As Integer = -1
        ''' <summary>
        ''' Row under the pointer, tracked over both the cell area and the row selector gutter. It
        ''' is cleared while the pointer is over the header, the scrollbar or a resize edge.
        ''' </summary>
        Private _hoverRowIndex As Integer = -1
        Private _hoverHeaderColumnIndex As Integer = -1
        ''' <summary>
        ''' Column whose right edge is within grab distance of the pointer in the header. It drives
        ''' both the resize cursor and the header resize cue.
        ''' </summary>
        Private _hoverResizeColumnIndex As Integer = -1
        Private _selectionMode As DRAVOLIODataGridSelectionMode = DRAVOLIODataGridSelectionMode.Cell
        Private _rowHeightDip As Single = 36.0F
        Private _headerHeightDip As Single = 36.0F
        ''' <summary>
        ''' Address, original value and session of the active cell edit. BeginCellEdit sets all
        ''' three together, and commit and cancel clear all three together. IsCellEditActive
        ''' requires both the session and a valid address.
        ''' </summary>
        Private _editingAddress As DRAVOLIODataGridCellAddress = Nothing
        Private _editingOriginalValue As Object = Nothing
        Private _editSession As DRAVOLIODataGridCellEditSession = Nothing
        ''' <summary>
        ''' Non-null only while a RunWithPreservedSelection action is running. A Changed
        ''' notification applied synchronously during that action reads it to keep the captured row
        ''' selected; posted notifications run after it has been cleared.
        ''' </summary>
        Private _preservedSelectionRow As DRAVOLIODataGridRow = Nothing
        Private _isOverScrollbar As Boolean
        ''' <summary>
        ''' Set when a left press on a cell starts a drag selection. While either drag flag is set,
        ''' OnMouseMove extends the selection instead of updating hover state.
        ''' </summary>
        Private _isPointerRangeSelecting As Boolean
        ''' <summary>
        ''' Set when the drag started in the row selector gutter. Moves then select whole rows
        ''' rather than a cell rectangle.
        ''' </summary>
        Private _isPointerRowRangeSelecting As Boolean
        ''' <summary>
        ''' Row height in pixels from the last Render. Hit testing and paging use it; the 36 default
        ''' applies only before the first pass.
        ''' </summary>
        Private _lastRowHeightPx As Single = 36.0F
        ''' <summary>
        ''' Model index of the column being resized, or -1. A non-negative value routes mouse moves
        ''' to UpdateColumnResize and keeps the resize guide drawn.
        ''' </summary>
        Private _resizingColumnIndex As Integer = -1
        ''' <summary>
        ''' DPI from the last Render. HitTestColumnResizeEdge uses it to convert the grab distance,
        ''' and RefreshLastColumnLayoutForCurrentViewport uses it to rebuild the layout outside
        ''' Render.
        ''' </summary>
        Private _lastDpi As Single = 1.0F
        Private _summaryFooterMode As DRAVOLIODataGridSummaryFooterMode = DRAVOLIODataGridSummaryFooterMode.Automatic
        Private _summaryAutoPreparationRowLimit As Integer = DefaultSummaryAutoPreparationSourceRowLimit
        ''' <summary>
        ''' Outcome of the last summary policy evaluation. The readiness report, the diagnostic
        ''' properties and the footer presentation read these two fields.
        ''' </summary>
        Private _summaryAutomaticPreparationSkipped As Boolean
        Private _summaryPreparationPolicyReasonCode As String = String.Empty
        ''' <summary>
        ''' Nesting depth of SelectionChanged dispatch. A raise while the depth is above zero is
        ''' suppressed and recorded in _selectionChangedReentrancySuppressed, which is never reset.
        ''' </summary>
        Private _selectionChangedEventDepth As Integer
        Private _selectionChangedReentrancySuppressed As Boolean
        ''' <summary>
        ''' Same reentrancy guard as the selection pair, applied to CellValueChanged.
        ''' </summary>
        Private _cellValueChangedEventDepth As Integer
        Private _cellValueChangedReentrancySuppressed As Boolean

        ''' <summary>
        ''' Starts with an empty view of the grid's own, so Columns, Rows and AddRow work before any
        ''' SetDataView call. It subscribes to that view's Changed event and runs the summary policy
        ''' once so the diagnostic fields are populated.
        ''' </summary>
        Public Sub New()
            _view = New DRAVOLIODataView()
            AddHandler _view.Changed, AddressOf OnDataViewChanged
            PrepareVisibleSummarySnapshotIfPractical()
        End Sub

        ''' <summary>
        ''' Bumps the generation first, so any DataView post still queued with the previous services
        ''' finds a mismatch and does nothing. The open menu is closed and the menu service dropped
        ''' because they belong to the old float runtime. When unbinding, the scroll interaction is
        ''' cancelled because its repeat clock posts through these services, and the pending flag is
        ''' cleared so a later bind can post again.
        ''' </summary>
        Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
            If Object.ReferenceEquals(_runtimeServices, services) Then
                Return
            End If

            Threading.Interlocked.Increment(_runtimeServicesGeneration)
            CloseColumnMenu()
            If services Is Nothing AndAlso _scroll IsNot Nothing Then
                _scroll.CancelInteraction()
            End If
            _runtimeServices = services
            If services IsNot Nothing Then
                _hasEverBoundRuntimeServices = True
            End If
            If services Is Nothing Then
                Threading.Interlocked.Exchange(_pendingDataViewChangedUiPost, 0)
            End If
            _columnContextMenuService = Nothing
            InvalidateVisual()
        End Sub

        Public Event SelectionChanged As EventHandler
        Public Event CellValueChanged As EventHandler(Of DRAVOLIODataGridCellValueChangedEventArgs)

        Public ReadOnly Property DataView As DRAVOLIODataView
            Get
                Return _view
            End Get
        End Property

        ''' <summary>
        ''' Undefined enum values are stored as Automatic. A real change re-runs the summary policy
        ''' before redrawing, so the footer and the diagnostics reflect the new mode.
        ''' </summary>
        Public Property SummaryFooterMode As DRAVOLIODataGridSummaryFooterMode
            Get
                Return _summaryFooterMode
            End Get
            Set(value As DRAVOLIODataGridSummaryFooterMode)
                Dim normalized As DRAVOLIODataGridSummaryFooterMode = NormalizeSummaryFooterMode(value)
                If _summaryFooterMode = normalized Then
                    Return
                End If

                _summaryFooterMode = normalized
                PrepareVisibleSummarySnapshotIfPractical()
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Negative values are stored as 0; for example, -5 becomes 0. A changed limit re-runs the
        ''' summary policy, which may switch between preparing the snapshot and reporting a
        ''' large-data skip.
        ''' </summary>
        Public Property SummaryAutoPreparationRowLimit As Integer
            Get
                Return _summaryAutoPreparationRowLimit
            End Get
            Set(value As Integer)
                Dim normalized As Integer = Math.Max(0, value)
                If _summaryAutoPreparationRowLimit = normalized Then
                    Return
                End If

                _summaryAutoPreparationRowLimit = normalized
                PrepareVisibleSummarySnapshotIfPractical()
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Rejects Nothing and treats rebinding the same instance as a no-op. The Changed handler
        ''' moves to the new view, and the cached column layout is dropped because the new view may
        ''' have a different column set. Selection is normalized without a preserved row, so indexes
        ''' still in range are kept, out-of-range rows fall back to row 0, and invalid columns fall
        ''' back to the first visible column. Returns the grid for chaining.
        ''' </summary>
        Public Function SetDataView(view As DRAVOLIODataView) As DRAVOLIODataGrid
            If view Is Nothing Then
                Throw New ArgumentNullException(NameOf(view))
            End If

            If Object.ReferenceEquals(_view, view) Then
                Return Me
            End If

            RemoveHandler _view.Changed, AddressOf OnDataViewChanged
            _view = view
            AddHandler _view.Changed, AddressOf OnDataViewChanged
            _columnViewportCache.Invalidate()
            _lastColumnLayout = Nothing
            PrepareVisibleSummarySnapshotIfPractical()
            NormalizeSelectionAfterDataChange()
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Hands the current view, the row and header heights, and the summary settings and policy
        ''' outcome to the readiness gate, which builds the report from them.
        ''' </summary>
        Friend Function CreateReadinessReport() As DRAVOLIODataGridReadinessReport
            Return DRAVOLIODataGridReadinessGate.Evaluate(
                _view,
                _rowHeightDip,
                _headerHeightDip,
                _summaryFooterMode,
                _summaryAutoPreparationRowLimit,
                _summaryAutomaticPreparationSkipped,
                _summaryPreparationPolicyReasonCode)
        End Function

        Friend ReadOnly Property HasAutomaticSummarySkipDiagnostic As Boolean
            Get
                Return _summaryAutomaticPreparationSkipped
            End Get
        End Property

        Friend ReadOnly Property SummaryPreparationPolicyReasonCode As String
            Get
                Return _summaryPreparationPolicyReasonCode
            End Get
        End Property

        ''' <summary>
        ''' True only when Automatic preparation was skipped for the "AutomaticLargeDataSkipped"
        ''' reason and the footer would actually show the diagnostic row built for an empty summary.
        ''' ResolveSummaryFooterPresentationRow returns that row only in Automatic mode, so this is
        ''' also False in the other modes.
        ''' </summary>
        Friend ReadOnly Property HasAutomaticSummaryFooterUiDiagnostic As Boolean
            Get
                Return _summaryAutomaticPreparationSkipped AndAlso
                       String.Equals(_summaryPreparationPolicyReasonCode, "AutomaticLargeDataSkipped", StringComparison.Ordinal) AndAlso
                       ResolveSummaryFooterPresentationRow(DRAVOLIODataGridSummaryRow.Empty).HasContent
            End Get
        End Property

        Friend ReadOnly Property HasSelectionChangedReentrancyDiagnostic As Boolean
            Get
                Return _selectionChangedReentrancySuppressed
            End Get
        End Property

        Friend ReadOnly Property HasCellValueChangedReentrancyDiagnostic As Boolean
            Get
                Return _cellValueChangedReentrancySuppressed
            End Get
        End Property

        ''' <summary>
        ''' Selection motion is stopped on both dispose paths. Managed teardown closes the menu,
        ''' bumps the generation so queued view posts do nothing, unhooks the view and disposes the
        ''' scroll adapter, which Render and the probes recreate only through EnsureScroll.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            StopSelectionMotion()
            If disposing Then
                CloseColumnMenu()
                Threading.Interlocked.Increment(_runtimeServicesGeneration)
                Threading.Interlocked.Exchange(_pendingDataViewChangedUiPost, 0)
                _runtimeServices = Nothing
                If _view IsNot Nothing Then
                    RemoveHandler _view.Changed, AddressOf OnDataViewChanged
                End If
                If _scroll IsNot Nothing Then
                    _scroll.Dispose()
                    _scroll = Nothing
                End If
            End If

            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Drops the runtime services without clearing _hasEverBoundRuntimeServices. After
        ''' detaching, DataView changes are reported and dropped until the grid is bound to services
        ''' again.
        ''' </summary>
        Protected Overrides Sub OnDetached()
            StopSelectionMotion()
            CloseColumnMenu()
            DropRuntimeServicesAfterDetach()
            MyBase.OnDetached()
        End Sub

        ''' <summary>
        ''' Events from a view other than the bound one are ignored. With no services, a grid that
        ''' was never hosted applies the change synchronously on the raising thread, while a grid
        ''' that lost its host reports the drop. With services, the change is coalesced into a
        ''' single UI post that rechecks the generation before applying.
        ''' </summary>
        Private Sub OnDataViewChanged(sender As Object, e As EventArgs)
            Dim changedView As DRAVOLIODataView = TryCast(sender, DRAVOLIODataView)
            If changedView Is Nothing OrElse Not Object.ReferenceEquals(changedView, _view) OrElse IsDisposed Then
                Return
            End If

            Dim services As DRAVOLIOControlRuntimeServices = _runtimeServices
            Dim expectedGeneration As Long = Threading.Interlocked.Read(_runtimeServicesGeneration)
            If services Is Nothing Then
                If _hasEverBoundRuntimeServices Then
                    DRAVOLIOControlRuntimeServices.ReportDroppedUiPostWithoutFallback(
                        "DRAVOLIODataGrid.DataViewChanged",
                        "DRAVOLIODataGrid dropped a DataView change because the control no longer has an owning UI dispatcher.")
                    Return
                End If

                ApplyDataViewChangedOnUiThread(changedView, expectedGeneration)
                Return
            End If

            ' Exchange returns the previous value. If it was already 1, a post is queued; that
            ' post reads the view's state when it runs, so this change needs no post of its own.
            If Threading.Interlocked.Exchange(_pendingDataViewChangedUiPost, 1) = 1 Then
                Return
            End If

            Dim posted As Boolean = services.PostToUiThread(
                Sub()
                    ' A stale generation returns without touching the flag, because bind, detach
                    ' and dispose already reset it to 0 when they bumped the generation.
                    If expectedGeneration <> Threading.Interlocked.Read(_runtimeServicesGeneration) Then
                        Return
                    End If
                    ' Cleared before applying, so a Changed event raised during the apply can
                    ' queue a fresh post instead of being absorbed.
                    Threading.Interlocked.Exchange(_pendingDataViewChangedUiPost, 0)
                    ApplyDataViewChangedOnUiThread(changedView, expectedGeneration)
                End Sub,
                "DRAVOLIODataGrid.DataViewChanged")
            ' A rejected post resets the flag, otherwise every later change would see 1 and never
            ' post again.
            If Not posted Then
                Threading.Interlocked.Exchange(_pendingDataViewChangedUiPost, 0)
                DRAVOLIOControlRuntimeServices.ReportDroppedUiPostWithoutFallback(
                    "DRAVOLIODataGrid.DataViewChanged",
                    "DRAVOLIODataGrid dropped a DataView change because the owning UI dispatcher rejected the post.")
            End If
        End Sub

        ''' <summary>
        ''' Shared detach teardown. It bumps the generation and clears the pending flag so queued
        ''' view posts do nothing, then forgets the services and menu service and cancels any scroll
        ''' interaction in progress.
        ''' </summary>
        Private Sub DropRuntimeServicesAfterDetach()
            Threading.Interlocked.Increment(_runtimeServicesGeneration)
            Threading.Interlocked.Exchange(_pendingDataViewChangedUiPost, 0)
            _runtimeServices = Nothing
            _columnContextMenuService = Nothing
            If _scroll IsNot Nothing Then
                _scroll.CancelInteraction()
            End If
        End Sub

        ''' <summary>
        ''' Rechecks every condition, because a post may run after a rebind, a detach, a view swap
        ''' or a dispose. Drags, resizes, the menu and any edit are abandoned because their row and
        ''' column indexes may now point at different data; the edit is cancelled, not committed.
        ''' Selection is then normalized using _preservedSelectionRow, which is non-null only when
        ''' the change arrived synchronously inside RunWithPreservedSelection.
        ''' </summary>
        Private Sub ApplyDataViewChangedOnUiThread(expectedView As DRAVOLIODataView, expectedRuntimeServicesGeneration As Long)
            If expectedRuntimeServicesGeneration <> Threading.Interlocked.Read(_runtimeServicesGeneration) OrElse
               expectedView Is Nothing OrElse
               Not Object.ReferenceEquals(expectedView, _view) OrElse
               IsDisposed OrElse
               (_hasEverBoundRuntimeServices AndAlso _runtimeServices Is Nothing) Then
                Return
            End If

            StopSelectionMotion()
            CancelPointerRangeSelection()
            CancelColumnResize()
            CloseColumnMenu()
            If IsCellEditActive() Then
                CancelCellEdit()
            End If
            _hoverHeaderColumnIndex = -1
            _hoverResizeColumnIndex = -1
            _columnViewportCache.Invalidate()
            PrepareVisibleSummarySnapshotIfPractical()
            NormalizeSelectionAfterDataChange(_preservedSelectionRow)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The policy sees the view, the mode and the row limit. Its skip flag and reason code are
        ''' always recorded for diagnostics and the footer, and the view is asked to prepare its
        ''' visible summary snapshot only when the policy says it should.
        ''' </summary>
        Private Sub PrepareVisibleSummarySnapshotIfPractical()
            Dim decision = DRAVOLIODataGridSummaryPreparationPolicy.Evaluate(
                _view,
                _summaryFooterMode,
                _summaryAutoPreparationRowLimit)
            _summaryAutomaticPreparationSkipped = decision.AutomaticPreparationSkipped
            _summaryPreparationPolicyReasonCode = decision.ReasonCode
            If _view IsNot Nothing AndAlso decision.ShouldPrepare Then
                _view.PrepareVisibleSummarySnapshot()
            End If
        End Sub

        ''' <summary>
        ''' A summary row with content always wins. Without one, the footer shows the policy's
        ''' large-data diagnostic row only in Automatic mode after a skip for
        ''' "AutomaticLargeDataSkipped". Every other case yields the empty row, which
        ''' ResolveSummaryFooterHeightPx turns into a zero footer height.
        ''' </summary>
        Private Function ResolveSummaryFooterPresentationRow(summaryRow As DRAVOLIODataGridSummaryRow) As DRAVOLIODataGridSummaryRow
            If summaryRow IsNot Nothing AndAlso summaryRow.HasContent Then
                Return summaryRow
            End If

            If Not _summaryAutomaticPreparationSkipped OrElse
               _summaryFooterMode <> DRAVOLIODataGridSummaryFooterMode.Automatic OrElse
               Not String.Equals(_summaryPreparationPolicyReasonCode, "AutomaticLargeDataSkipped", StringComparison.Ordinal) Then
                Return DRAVOLIODataGridSummaryRow.Empty
            End If

            Return DRAVOLIODataGridSummaryPreparationPolicy.CreateAutomaticLargeDataDiagnosticRow(_view, _summaryPreparationPolicyReasonCode)
        End Function

        ''' <summary>
        ''' Guards against integer values cast to the enum that are not one of its three defined
        ''' members.
        ''' </summary>
        Private Shared Function NormalizeSummaryFooterMode(value As DRAVOLIODataGridSummaryFooterMode) As DRAVOLIODataGridSummaryFooterMode
            Select Case value
                Case DRAVOLIODataGridSummaryFooterMode.Automatic,
                     DRAVOLIODataGridSummaryFooterMode.Always,
                     DRAVOLIODataGridSummaryFooterMode.Disabled
                    Return value
                Case Else
                    Return DRAVOLIODataGridSummaryFooterMode.Automatic
            End Select
        End Function

        ''' <summary>
        ''' The layout plan must ask for a footer and the mode must not be Disabled. Render checks
        ''' this before reading the summary snapshot.
        ''' </summary>
        Private Function IsSummaryFooterEnabledForLayout(gridPlan As DRAVOLIODataGridLayoutPlan) As Boolean
            Return gridPlan IsNot Nothing AndAlso
                   gridPlan.ShowSummaryFooter AndAlso
                   _summaryFooterMode <> DRAVOLIODataGridSummaryFooterMode.Disabled
        End Function

        ''' <summary>
        ''' Falls back to 1.0 when the context is missing or its Dpi is zero, negative, NaN or
        ''' infinite, so the pixel conversions never multiply by an unusable factor.
        ''' </summary>
        Private Shared Function SafeDpi(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext) As Single
            If ctx Is Nothing Then Return 1.0F
            Dim dpi As Single = ctx.Dpi
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then Return 1.0F
            Return dpi
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIODataGrid
            Return WithBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Function

        ''' <summary>
        ''' NaN or infinite coordinates become 0, and extents also lose negative values. For
        ''' example, (10, NaN, -5, 20) gives the rectangle left 10, top 0, right 10, bottom 20.
        ''' Returns the grid for chaining.
        ''' </summary>
        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIODataGrid
            Dim normalizedX As Single = NormalizeCoordinate(x)
            Dim normalizedY As Single = NormalizeCoordinate(y)
            Dim normalizedWidth As Single = NormalizeExtent(width)
            Dim normalizedHeight As Single = NormalizeExtent(height)
            SetLocalLayoutBoundsInternal(New SKRect(normalizedX,
                                                   normalizedY,
                                                   normalizedX + normalizedWidth,
                                                   normalizedY + normalizedHeight))
            Return Me
        End Function

        Private Shared Function NormalizeCoordinate(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            Return value
        End Function

        Private Shared Function NormalizeExtent(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            Return Math.Max(0.0F, value)
        End Function

        ''' <summary>
        ''' Builds a full, non-virtualized description of the grid: every visible column and every
        ''' visible row with one cell per visible column. Columns carry both their model index and
        ''' their position among visible columns. Without a view it returns zero counts and no
        ''' collections.
        ''' </summary>
        Friend Function CreateAccessibilitySnapshot() As DRAVOLIODataGridAccessibilitySnapshot
            Dim viewSnapshot As DRAVOLIODataView = _view
            If viewSnapshot Is Nothing Then
                Return New DRAVOLIODataGridAccessibilitySnapshot(
                    BuildAccessibilityGridName(0, 0),
                    0,
                    0,
                    Nothing,
                    Nothing,
                    Nothing,
                    Nothing,
                    HasKeyboardFocus,
                    False)
            End If

            Dim cultureSnapshot As DRAVOLIODataViewCultureSnapshot = viewSnapshot.CultureSnapshot
            Dim columnSemantics As New List(Of DRAVOLIODataGridAccessibilityColumnSemantics)()
            Dim visibleColumnIndexes As New List(Of Integer)()
            ' The loop index is the model index; hidden and null columns are skipped, so
            ' visibleColumnIndex counts only the columns actually listed.
            For displayColumnIndex As Integer = 0 To viewSnapshot.Columns.Count - 1
                Dim modelColumn As DRAVOLIODataGridColumn = viewSnapshot.Columns(displayColumnIndex)
                If modelColumn Is Nothing OrElse Not modelColumn.IsVisible Then
                    Continue For
                End If

                Dim visibleColumnIndex As Integer = visibleColumnIndexes.Count
                Dim headerText As String = If(modelColumn.HeaderText, String.Empty)
                visibleColumnIndexes.Add(displayColumnIndex)
                columnSemantics.Add(New DRAVOLIODataGridAccessibilityColumnSemantics(
                    displayColumnIndex,
                    visibleColumnIndex,
                    modelColumn.Key,
                    headerText,
                    BuildAccessibilityColumnName(visibleColumnIndex, headerText),
                    ResolveAccessibilitySortState(modelColumn.Key)))
            Next

            Dim rowSemantics As New List(Of DRAVOLIODataGridAccessibilityRowSemantics)()
            Dim selectedCell As DRAVOLIODataGridAccessibilityCellSemantics = Nothing
            Dim selectedRowCell As DRAVOLIODataGridAccessibilityCellSemantics = Nothing
            ' Every visible row is walked, so the cost grows with visible rows times visible
            ' columns regardless of what is on screen.
            For visibleRowIndex As Integer = 0 To viewSnapshot.VisibleRowCount - 1
                Dim rowSnapshot As DRAVOLIODataGridRow = viewSnapshot.GetVisibleRow(visibleRowIndex)
                Dim rowCells As New List(Of DRAVOLIODataGridAccessibilityCellSemantics)()
                Dim rowIsSelected As Boolean = visibleRowIndex = _selectedRowIndex

                For visibleColumnIndex As Integer = 0 To visibleColumnIndexes.Count - 1
                    Dim modelColumnIndex As Integer = visibleColumnIndexes(visibleColumnIndex)
                    Dim modelColumn As DRAVOLIODataGridColumn = viewSnapshot.Columns(modelColumnIndex)
                    If modelColumn Is Nothing Then
                        Continue For
                    End If

                    Dim headerText As String = If(modelColumn.HeaderText, String.Empty)
                    Dim cellText As String = If(rowSnapshot Is Nothing, String.Empty, rowSnapshot.GetText(modelColumn, cultureSnapshot))
                    ' Only Cell mode has a focused cell, and it is the one at the selected row and
                    ' selected model column.
                    Dim cellIsFocused As Boolean =
                        _selectionMode = DRAVOLIODataGridSelectionMode.Cell AndAlso
                        visibleRowIndex = _selectedRowIndex AndAlso
                        modelColumnIndex = _selectedColumnIndex
                    ' In Row mode the selected row reports just its first visible cell as
                    ' selected, so row selection appears once per row rather than once per cell.
                    Dim rowCellIsSelected As Boolean =
                        cellIsFocused OrElse
                        (_selectionMode = DRAVOLIODataGridSelectionMode.Row AndAlso rowIsSelected AndAlso visibleColumnIndex = 0)
                    Dim cell As New DRAVOLIODataGridAccessibilityCellSemantics(
                        visibleRowIndex,
                        modelColumnIndex,
                        visibleColumnIndex,
                        modelColumn.Key,
                        headerText,
                        cellText,
                        BuildAccessibilityCellName(visibleRowIndex, visibleColumnIndex, headerText, cellText),
                        cellIsFocused,
                        rowCellIsSelected,
                        ResolveAccessibilitySortState(modelColumn.Key))

                    If cellIsFocused Then
                        selectedCell = cell
                    End If
                    If rowCellIsSelected Then
                        selectedRowCell = cell
                    End If
                    rowCells.Add(cell)
                Next

                rowSemantics.Add(New DRAVOLIODataGridAccessibilityRowSemantics(
                    visibleRowIndex,
                    BuildAccessibilityRowName(visibleRowIndex),
                    rowSnapshot,
                    rowIsSelected,
                    rowCells))
            Next

            Return New DRAVOLIODataGridAccessibilitySnapshot(
                BuildAccessibilityGridName(viewSnapshot.VisibleRowCount, columnSemantics.Count),
                viewSnapshot.VisibleRowCount,
                columnSemantics.Count,
                columnSemantics,
                rowSemantics,
                selectedCell,
                selectedRowCell,
                HasKeyboardFocus,
                cultureSnapshot.IsRightToLeft)
        End Function

        ''' <summary>
        ''' Only one sort column is tracked by the view, so a column reports Ascending or Descending
        ''' only when its normalized key matches the view's sort key, ignoring case. Empty keys and
        ''' any other sort direction report None.
        ''' </summary>
        Private Function ResolveAccessibilitySortState(columnKey As String) As DRAVOLIODataGridAccessibilitySortState
            Dim normalizedKey As String = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
            If _view Is Nothing OrElse normalizedKey.Length = 0 Then
                Return DRAVOLIODataGridAccessibilitySortState.None
            End If
            If Not String.Equals(_view.SortColumnKey, normalizedKey, StringComparison.OrdinalIgnoreCase) Then
                Return DRAVOLIODataGridAccessibilitySortState.None
            End If

            Select Case _view.SortDirection
                Case DRAVOLIODataGridSortDirection.Ascending
                    Return DRAVOLIODataGridAccessibilitySortState.Ascending
                Case DRAVOLIODataGridSortDirection.Descending
                    Return DRAVOLIODataGridAccessibilitySortState.Descending
                Case Else
                    Return DRAVOLIODataGridAccessibilitySortState.None
            End Select
        End Function

        ''' <summary>
        ''' Counts are clamped at zero and formatted with the invariant culture, so the name does
        ''' not change with the user's locale.
        ''' </summary>
        Private Shared Function BuildAccessibilityGridName(rowCount As Integer, columnCount As Integer) As String
            Return String.Format(
                Globalization.CultureInfo.InvariantCulture,
                "Data grid, {0} rows, {1} columns",
                Math.Max(0, rowCount),
                Math.Max(0, columnCount))
        End Function

        Private Shared Function BuildAccessibilityRowName(rowIndex As Integer) As String
            Return String.Format(
                Globalization.CultureInfo.InvariantCulture,
                "Row {0}",
                Math.Max(0, rowIndex) + 1)
        End Function

        ''' <summary>
        ''' The position is shown 1-based. A blank or whitespace header falls back to "Column n".
        ''' For example, index 2 with header "  " gives "Column 3: Column 3".
        ''' </summary>
        Private Shared Function BuildAccessibilityColumnName(displayColumnIndex As Integer, headerText As String) As String
            Dim normalizedHeader As String = If(headerText, String.Empty).Trim()
            If normalizedHeader.Length = 0 Then
                normalizedHeader = String.Format(
                    Globalization.CultureInfo.InvariantCulture,
                    "Column {0}",
                    Math.Max(0, displayColumnIndex) + 1)
            End If

            Return String.Format(
                Globalization.CultureInfo.InvariantCulture,
                "Column {0}: {1}",
                Math.Max(0, displayColumnIndex) + 1,
                normalizedHeader)
        End Function

        ''' <summary>
        ''' Row and column positions are 1-based. When the trimmed cell text is empty, the text part
        ''' is omitted. For example, (2, 0, "", " 5 ") gives "Row 3, Column 1: 5", and (0, 1,
        ''' "Name", "") gives "Row 1, Name".
        ''' </summary>
        Private Shared Function BuildAccessibilityCellName(
            rowIndex As Integer,
            displayColumnIndex As Integer,
            headerText As String,
            cellText As String) As String
            Dim normalizedHeader As String = If(headerText, String.Empty).Trim()
            If normalizedHeader.Length = 0 Then
                normalizedHeader = String.Format(
                    Globalization.CultureInfo.InvariantCulture,
                    "Column {0}",
                    Math.Max(0, displayColumnIndex) + 1)
            End If

            Dim normalizedText As String = If(cellText, String.Empty).Trim()
            If normalizedText.Length = 0 Then
                Return String.Format(
                    Globalization.CultureInfo.InvariantCulture,
                    "Row {0}, {1}",
                    Math.Max(0, rowIndex) + 1,
                    normalizedHeader)
            End If

            Return String.Format(
                Globalization.CultureInfo.InvariantCulture,
                "Row {0}, {1}: {2}",
                Math.Max(0, rowIndex) + 1,
                normalizedHeader,
                normalizedText)
        End Function

        ''' <summary>
        ''' Reads through to the view, so hidden columns are included and indexes here are the model
        ''' indexes used everywhere in the grid.
        ''' </summary>
        Public ReadOnly Property Columns As IReadOnlyList(Of DRAVOLIODataGridColumn)
            Get
                Return _view.Columns
            End Get
        End Property

        Public Function AddColumn(key As String, headerText As String) As DRAVOLIODataGridColumn
            Return _view.AddColumn(key, headerText)
        End Function

        Public Function AddColumn(column As DRAVOLIODataGridColumn) As DRAVOLIODataGridColumn
            Return _view.AddColumn(column)
        End Function

        ''' <summary>
        ''' Out-of-range indexes are ignored. The value is stored on the column as given, and any
        ''' limits are up to the column.
        ''' </summary>
        Public Function SetColumnWidth(columnIndex As Integer, widthDip As Single) As DRAVOLIODataGrid
            If columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then
                Return Me
            End If

            _view.Columns(columnIndex).WidthDip = widthDip
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Works only for a point inside the last rendered header, and only on a column hit that is
        ''' visible.
        ''' </summary>
        Private Function ShowColumnMenuFromPointer(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            If ctx Is Nothing OrElse _lastHeaderRect.IsEmpty OrElse Not _lastHeaderRect.Contains(ptPx.X, ptPx.Y) Then
                Return False
            End If

            Dim columnIndex As Integer = HitTestColumn(ptPx)
            If columnIndex < 0 Then
                Return False
            End If

            Return ShowColumnMenu(ctx, columnIndex)
        End Function

        ''' <summary>
        ''' Menus opened from the keyboard need Cell mode. They anchor to the selected column or,
        ''' without a valid one, to the first visible column. The selected column is scrolled into
        ''' view first, which also refreshes _lastColumnLayout, so the anchor is taken from its
        ''' updated position.
        ''' </summary>
        Private Function ShowColumnMenuFromKeyboard(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext) As Boolean
            If ctx Is Nothing OrElse _selectionMode <> DRAVOLIODataGridSelectionMode.Cell Then
                Return False
            End If

            Dim columnIndex As Integer = NormalizeColumnIndex(_selectedColumnIndex)
            If columnIndex < 0 Then
                columnIndex = GetFirstVisibleColumnIndex()
            End If
            If columnIndex < 0 Then
                Return False
            End If

            If EnsureSelectedColumnVisible() Then
                InvalidateVisual()
            End If
            Return ShowColumnMenu(ctx, columnIndex)
        End Function

        ''' <summary>
        ''' Fails without showing anything when the column is hidden, when it is scrolled so far
        ''' that its clipped header rect is 1 px or less, or when no menu service can be created.
        ''' The menu index and hover index are set before Show so the header draws highlighted while
        ''' the menu is open. If Show throws, the exception goes to the input-boundary silencer and
        ''' the menu index is reset.
        ''' </summary>
        Private Function ShowColumnMenu(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext, columnIndex As Integer) As Boolean
            If ctx Is Nothing OrElse columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then
                Return False
            End If

            Dim column As DRAVOLIODataGridColumn = _view.Columns(columnIndex)
            If column Is Nothing OrElse Not column.IsVisible Then
                Return False
            End If

            Dim anchorRectPx As SKRect = ResolveColumnMenuAnchorRectPx(columnIndex)
            If anchorRectPx.IsEmpty OrElse anchorRectPx.Width <= 1.0F OrElse anchorRectPx.Height <= 1.0F Then
                Return False
            End If

            Dim menuService As DropDownMenuPopupService = EnsureColumnContextMenuService()
            If menuService Is Nothing Then
                Return False
            End If

            _columnMenuColumnIndex = columnIndex
            _hoverHeaderColumnIndex = columnIndex
            Try
                menuService.Show(
                    anchorRectPx,
                    Sub(menu As DRAVOLIODropDownMenuBuilder)
                        BuildColumnMenu(menu, ctx, columnIndex)
                    End Sub,
                    Nothing,
                    Nothing)
                InvalidateVisual()
                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIODataGrid.ContextMenu.Show",
                    NameOf(ShowColumnMenu),
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\DataGrid\Control\DRAVOLIODataGrid.Columns.vb",
                    94)
                _columnMenuColumnIndex = -1
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Each item closure captures this column and model index as they were when the menu was
        ''' built, and the enabled flags are a snapshot of the view at that moment. Items are
        ''' disabled rather than left out, so the menu layout is the same for every column except
        ''' for the hidden-column restore entries.
        ''' </summary>
        Private Sub BuildColumnMenu(menu As DRAVOLIODropDownMenuBuilder, ctx As Privarex.UI.Theming.DRAVOLIOThemeContext, columnIndex As Integer)
            If menu Is Nothing OrElse columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then
                Return
            End If

            Dim column As DRAVOLIODataGridColumn = _view.Columns(columnIndex)
            If column Is Nothing Then
                Return
            End If

            Dim canSort As Boolean = column.CanSort
            Dim columnSortActive As Boolean = String.Equals(_view.SortColumnKey, column.Key, StringComparison.OrdinalIgnoreCase)
            Dim columnFilterActive As Boolean = _view.HasActiveFilterForColumn(column.Key)
            Dim anyFilterActive As Boolean = _view.IsFilterActive
            Dim columnGroupActive As Boolean = _view.HasActiveGroupingForColumn(column.Key)
            ' Uses this column's value in the selected row, even when the selected cell is in
            ' another column. An empty result disables the filter item.
            Dim selectedValueText As String = ResolveSelectedCellFilterText(column)
            Dim hasSelectedValue As Boolean = selectedValueText.Length > 0

            menu.AddAction(
                "Sort ascending",
                "datagrid.sort.asc",
                Sub() ApplyColumnMenuSort(column.Key, DRAVOLIODataGridSortDirection.Ascending),
                canSort,
                "Click header",
                DRAVOLIODropDownMenuItemIntent.Default)

            menu.AddAction(
                "Sort descending",
                "datagrid.sort.desc",
                Sub() ApplyColumnMenuSort(column.Key, DRAVOLIODataGridSortDirection.Descending),
                canSort,
                String.Empty,
                DRAVOLIODropDownMenuItemIntent.Default)

            ' Enabled only when this column is the current sort column; the sort key match ignores
            ' case.
            menu.AddAction(
                "Clear sort",
                "datagrid.sort.clear",
                Sub() ApplyColumnMenuClearSort(),
                columnSortActive,
                String.Empty,
                DRAVOLIODropDownMenuItemIntent.Default)

            menu.AddSeparator()
            menu.AddAction(
                "Filter by selected value",
                "datagrid.filter.equals",
                Sub() ApplyColumnMenuSelectedValueFilter(column.Key, selectedValueText),
                hasSelectedValue,
                ResolveSelectedCellFilterShortcutText(selectedValueText),
                DRAVOLIODropDownMenuItemIntent.Default)

            menu.AddAction(
                "Clear this column filter",
                "datagrid.filter.clearColumn",
                Sub() ApplyColumnMenuClearColumnFilter(column.Key),
                columnFilterActive,
                String.Empty,
                DRAVOLIODropDownMenuItemIntent.Default)

            menu.AddAction(
                "Clear all filters",
                "datagrid.filter.clearAll",
                Sub() ApplyColumnMenuClearAllFilters(),
                anyFilterActive,
                String.Empty,
                DRAVOLIODropDownMenuItemIntent.Default)

            menu.AddSeparator()

            ' Disabled when the view already groups by this column.
            menu.AddAction(
                "Group by this column",
                "datagrid.group.byColumn",
                Sub() ApplyColumnMenuGrouping(column.Key),
                Not columnGroupActive,
                String.Empty,
                DRAVOLIODropDownMenuItemIntent.Default)

            menu.AddAction(
                "Clear grouping",
                "datagrid.group.clear",
                Sub() ApplyColumnMenuClearGrouping(),
                _view.IsGroupingActive,
                String.Empty,
                DRAVOLIODropDownMenuItemIntent.Default)

            menu.AddSeparator()
            menu.AddAction(
                "Auto-fit column",
                "datagrid.column.autofit",
                Sub() ApplyColumnMenuAutoFitColumn(columnIndex, ctx),
                column.CanResize,
                String.Empty,
                DRAVOLIODropDownMenuItemIntent.Default)

            menu.AddAction(
                "Auto-fit visible columns",
                "datagrid.column.autofitAll",
                Sub() ApplyColumnMenuAutoFitAll(ctx),
                HasAnyResizableVisibleColumn(),
                String.Empty,
                DRAVOLIODropDownMenuItemIntent.Default)

            menu.AddSeparator()
            menu.AddAction(
                "Hide this column",
                "datagrid.column.hide",
                Sub() ApplyColumnMenuHideColumn(columnIndex),
                CanHideColumn(columnIndex),
                String.Empty,
                DRAVOLIODropDownMenuItemIntent.Default)

            ' Entries for hidden columns go between "Hide this column" and "Show all columns"; at
            ' most six are added.
            AddHiddenColumnRestoreActions(menu)

            menu.AddAction(
                "Show all columns",
                "datagrid.column.showAll",
                Sub() ApplyColumnMenuShowAllColumns(),
                HasAnyHiddenColumn(),
                String.Empty,
                DRAVOLIODropDownMenuItemIntent.Default)

            menu.AddSeparator()
            ' Both export items build text for every visible row, independent of the current
            ' selection.
            menu.AddAction(
                "Copy visible rows as TSV",
                "datagrid.export.visibleTsv",
                Sub() CopyVisibleRowsToClipboard(DRAVOLIODataGridClipboardProfile.FormattedTsvWithHeaders),
                _view.VisibleRowCount > 0,
                String.Empty,
                DRAVOLIODropDownMenuItemIntent.Default)

            menu.AddAction(
                "Copy visible rows as CSV",
                "datagrid.export.visibleCsv",
                Sub() CopyVisibleRowsToClipboard(DRAVOLIODataGridClipboardProfile.FormattedCsvWithHeaders),
                _view.VisibleRowCount > 0,
                String.Empty,
                DRAVOLIODropDownMenuItemIntent.Default)
        End Sub

        ''' <summary>
        ''' Returns Nothing when the grid has no runtime services or the services have no float
        ''' runtime, so no menu can open while detached. The service is created once per binding.
        ''' Its host-context and viewport-bounds callbacks are evaluated when the service needs
        ''' them, not at creation.
        ''' </summary>
        Private Function EnsureColumnContextMenuService() As DropDownMenuPopupService
            Dim runtimeServices As DRAVOLIOControlRuntimeServices = _runtimeServices
            If runtimeServices Is Nothing Then
                Return Nothing
            End If

            Dim floatHost As DRAVOLIOFloatRuntime = runtimeServices.TryGetFloatRuntime()
            If floatHost Is Nothing Then
                Return Nothing
            End If

            If _columnContextMenuService Is Nothing Then
                _columnContextMenuService = New DropDownMenuPopupService(
                    floatHost,
                    Function()
                        Return If(Host Is Nothing, Nothing, Host.TryGetContext())
                    End Function,
                    Function()
                        Return ResolveColumnMenuViewportBoundsPx()
                    End Function,
                    "DRAVOLIO.DataGrid.ContextMenu",
                    "DRAVOLIO.ContextMenu")
                AddHandler _columnContextMenuService.Closed, AddressOf OnColumnMenuClosed
            End If

            Return _columnContextMenuService
        End Function

        ''' <summary>
        ''' Prefers the rendering surface size when it is larger than 1x1 px. Otherwise it uses a
        ''' rectangle from the origin to the farthest right and bottom edges of the cached header
        ''' and rows rects. It returns Empty when neither source gives more than 1 px in each
        ''' direction.
        ''' </summary>
        Private Function ResolveColumnMenuViewportBoundsPx() As SKRect
            Dim runtimeServices As DRAVOLIOControlRuntimeServices = _runtimeServices
            If runtimeServices IsNot Nothing Then
                Dim sizePx As SKSizeI = runtimeServices.TryGetSurfaceSizePx()
                If sizePx.Width > 1 AndAlso sizePx.Height > 1 Then
                    Return New SKRect(0.0F, 0.0F, CSng(sizePx.Width), CSng(sizePx.Height))
                End If
            End If

            If Not _lastHeaderRect.IsEmpty OrElse Not _lastRowsRect.IsEmpty Then
                Dim width As Single = Math.Max(_lastHeaderRect.Right, _lastRowsRect.Right)
                Dim height As Single = Math.Max(_lastHeaderRect.Bottom, _lastRowsRect.Bottom)
                If width > 1.0F AndAlso height > 1.0F Then
                    Return New SKRect(0.0F, 0.0F, width, height)
                End If
            End If

            Return SKRect.Empty
        End Function

        ''' <summary>
        ''' Column rects from the layout are indexed by model column index. The rect is stretched to
        ''' the header's height and then clipped to the column viewport, so a partly scrolled column
        ''' anchors to its visible part only.
        ''' </summary>
        Private Function ResolveColumnMenuAnchorRectPx(columnIndex As Integer) As SKRect
            If _lastColumnLayout Is Nothing OrElse columnIndex < 0 OrElse columnIndex >= _lastColumnLayout.ColumnRects.Count Then
                Return SKRect.Empty
            End If

            Dim rawRect As SKRect = _lastColumnLayout.ColumnRects(columnIndex)
            rawRect.Top = _lastHeaderRect.Top
            rawRect.Bottom = _lastHeaderRect.Bottom
            Dim clippedRect As SKRect = _lastColumnLayout.ResolveViewportClippedRect(columnIndex, rawRect, _lastHeaderRect)
            If clippedRect.Width <= 1.0F OrElse clippedRect.Height <= 1.0F Then
                Return SKRect.Empty
            End If

            Return clippedRect
        End Function

        ''' <summary>
        ''' Formats the raw cell value with the view's format culture rather than the column's
        ''' display text. Only when that conversion throws does it fall back to GetText. A missing
        ''' selection, row or value yields an empty string, which disables the filter menu item.
        ''' </summary>
        Private Function ResolveSelectedCellFilterText(column As DRAVOLIODataGridColumn) As String
            If column Is Nothing OrElse _selectedRowIndex < 0 Then
                Return String.Empty
            End If

            Dim row As DRAVOLIODataGridRow = _view.GetVisibleRow(_selectedRowIndex)
            If row Is Nothing Then
                Return String.Empty
            End If

            Dim value As Object = row.GetValue(column.Key)
            If value Is Nothing Then
                Return String.Empty
            End If

            Dim text As String
            Try
                text = Convert.ToString(value, _view.CultureSnapshot.FormatCulture)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIODataGrid.ContextMenu.FilterValue",
                    NameOf(ResolveSelectedCellFilterText),
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\DataGrid\Control\DRAVOLIODataGrid.Columns.vb",
                    205)
                text = row.GetText(column, _view.CultureSnapshot)
            End Try

            Return If(text, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Trims the value and cuts it to 18 characters plus an ellipsis. For example, a
        ''' 21-character value shows its first 18 characters followed by "…".
        ''' </summary>
        Private Shared Function ResolveSelectedCellFilterShortcutText(value As String) As String
            Dim shortcutText As String = If(value, String.Empty).Trim()
            If shortcutText.Length = 0 Then
                Return String.Empty
            End If
            If shortcutText.Length > 18 Then
                Return shortcutText.Substring(0, 18) & "…"
            End If

            Return shortcutText
        End Function

        ''' <summary>
        ''' Menu actions follow one pattern. The view change runs inside RunWithPreservedSelection
        ''' so the selected row object stays selected, and a second normalization then reclamps the
        ''' anchor and column against the new view before redrawing.
        ''' </summary>
        Private Sub ApplyColumnMenuSelectedValueFilter(columnKey As String, valueText As String)
            RunWithPreservedSelection(Sub() _view.SetColumnMenuFilter(
                columnKey,
                DRAVOLIODataViewFilterOperator.Equals,
                valueText))
            NormalizeSelectionAfterDataChange()
            InvalidateVisual()
        End Sub

        Private Sub ApplyColumnMenuClearColumnFilter(columnKey As String)
            RunWithPreservedSelection(Sub() _view.ClearColumnMenuFilter(columnKey))
            NormalizeSelectionAfterDataChange()
            InvalidateVisual()
        End Sub

        Private Sub ApplyColumnMenuClearAllFilters()
            RunWithPreservedSelection(Sub() _view.ClearAllMenuFilters())
            NormalizeSelectionAfterDataChange()
            InvalidateVisual()
        End Sub

        Private Sub ApplyColumnMenuGrouping(columnKey As String)
            RunWithPreservedSelection(Sub() _view.SetColumnMenuGrouping(columnKey))
            NormalizeSelectionAfterDataChange()
            InvalidateVisual()
        End Sub

        Private Sub ApplyColumnMenuClearGrouping()
            RunWithPreservedSelection(Sub() _view.ClearColumnMenuGrouping())
            NormalizeSelectionAfterDataChange()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' CanHideColumn is checked again because the menu closure may run after the columns
        ''' changed. Normalization moves a selection that was on the hidden column to the first
        ''' visible column, and the horizontal viewport then scrolls to it.
        ''' </summary>
        Private Sub ApplyColumnMenuHideColumn(columnIndex As Integer)
            If Not CanHideColumn(columnIndex) Then
                Return
            End If

            RunWithPreservedSelection(Sub() _view.Columns(columnIndex).IsVisible = False)
            NormalizeSelectionAfterDataChange()
            EnsureSelectedColumnVisible()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Does nothing for an out-of-range index or a column that is already visible, for example
        ''' one restored some other way after this menu was built.
        ''' </summary>
        Private Sub ApplyColumnMenuShowColumn(columnIndex As Integer)
            If columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then
                Return
            End If

            Dim column As DRAVOLIODataGridColumn = _view.Columns(columnIndex)
            If column Is Nothing OrElse column.IsVisible Then
                Return
            End If

            RunWithPreservedSelection(Sub() column.IsVisible = True)
            NormalizeSelectionAfterDataChange()
            EnsureSelectedColumnVisible()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' After every column is shown, the selected column is scrolled back into view because the
        ''' columns before it may have grown wider.
        ''' </summary>
        Private Sub ApplyColumnMenuShowAllColumns()
            If Not HasAnyHiddenColumn() Then
                Return
            End If

            RunWithPreservedSelection(Sub()
                                          For Each column In _view.Columns
                                              If column IsNot Nothing Then
                                                  column.IsVisible = True
                                              End If
                                          Next
                                      End Sub)
            NormalizeSelectionAfterDataChange()
            EnsureSelectedColumnVisible()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Covers visible rows 0 to VisibleRowCount - 1 and the whole model column range. True is
        ''' passed in the position where CreateClipboardText passes the Row-mode flag. Empty text is
        ''' not sent, because Windows Forms Clipboard.SetText throws on an empty string. Clipboard
        ''' failures such as a locked clipboard go to the input-boundary silencer.
        ''' </summary>
        Private Sub CopyVisibleRowsToClipboard(profile As DRAVOLIODataGridClipboardProfile)
            Dim text As String = DRAVOLIODataGridClipboardBuilder.BuildVisibleRange(
                _view,
                0,
                Math.Max(0, _view.VisibleRowCount - 1),
                0,
                Math.Max(0, _view.Columns.Count - 1),
                True,
                profile)
            If text.Length = 0 Then
                Return
            End If

            Try
                Clipboard.SetText(text)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIODataGrid.Export.CopyVisibleRows",
                    NameOf(CopyVisibleRowsToClipboard),
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\DataGrid\Control\DRAVOLIODataGrid.Columns.vb",
                    296)
            End Try
        End Sub

        ''' <summary>
        ''' A redraw is requested only when AutoFitColumn actually changed the width.
        ''' </summary>
        Private Sub ApplyColumnMenuAutoFitColumn(columnIndex As Integer, ctx As Privarex.UI.Theming.DRAVOLIOThemeContext)
            If AutoFitColumn(columnIndex, ctx) Then
                InvalidateVisual()
            End If
        End Sub

        Private Sub ApplyColumnMenuAutoFitAll(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext)
            If AutoFitAllResizableColumns(ctx) Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Enables the "Auto-fit visible columns" menu item.
        ''' </summary>
        Private Function HasAnyResizableVisibleColumn() As Boolean
            For Each column In _view.Columns
                If column IsNot Nothing AndAlso column.IsVisible AndAlso column.CanResize Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Never allows hiding the last visible column. For example, with three columns of which
        ''' one is hidden, one more can be hidden, but the final one cannot.
        ''' </summary>
        Private Function CanHideColumn(columnIndex As Integer) As Boolean
            If columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then
                Return False
            End If

            Dim column As DRAVOLIODataGridColumn = _view.Columns(columnIndex)
            If column Is Nothing OrElse Not column.IsVisible Then
                Return False
            End If

            Return ResolveVisibleColumnCount() > 1
        End Function

        Private Function ResolveVisibleColumnCount() As Integer
            Dim count As Integer = 0
            For Each column In _view.Columns
                If column IsNot Nothing AndAlso column.IsVisible Then
                    count += 1
                End If
            Next

            Return count
        End Function

        Private Function HasAnyHiddenColumn() As Boolean
            For Each column In _view.Columns
                If column IsNot Nothing AndAlso Not column.IsVisible Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' capturedIndex is declared inside the loop, so each closure holds its own model index. At
        ''' most six hidden columns get a restore entry, and "Show all columns" covers the rest.
        ''' Each item id includes the column key.
        ''' </summary>
        Private Sub AddHiddenColumnRestoreActions(menu As DRAVOLIODropDownMenuBuilder)
            If menu Is Nothing Then
                Return
            End If

            Dim addedCount As Integer = 0
            For columnIndex As Integer = 0 To _view.Columns.Count - 1
                Dim capturedIndex As Integer = columnIndex
                Dim column As DRAVOLIODataGridColumn = _view.Columns(capturedIndex)
                If column Is Nothing OrElse column.IsVisible Then
                    Continue For
                End If

                Dim title As String = ResolveShowColumnMenuTitle(column)
                menu.AddAction(
                    title,
                    "datagrid.column.show." & column.Key,
                    Sub() ApplyColumnMenuShowColumn(capturedIndex),
                    True,
                    String.Empty,
                    DRAVOLIODropDownMenuItemIntent.Default)
                addedCount += 1
                If addedCount >= 6 Then
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Falls back from header text to the key and cuts it to 24 characters plus an ellipsis, so
        ''' a long header cannot widen the menu. For example, "Customer shipping address line"
        ''' becomes "Show Customer shipping addre…".
        ''' </summary>
        Private Shared Function ResolveShowColumnMenuTitle(column As DRAVOLIODataGridColumn) As String
            If column Is Nothing Then
                Return "Show column"
            End If

            Dim text As String = If(column.HeaderText, String.Empty).Trim()
            If text.Length = 0 Then
                text = column.Key
            End If
            If text.Length > 24 Then
                text = text.Substring(0, 24) & "…"
            End If

            Return "Show " & text
        End Function

        Private Function IsColumnMenuOpen() As Boolean
            Return _columnContextMenuService IsNot Nothing AndAlso _columnContextMenuService.IsOpen
        End Function

        ''' <summary>
        ''' Exceptions from Close go to the silencer. The menu index is cleared whether Close
        ''' succeeded, threw or there was no service.
        ''' </summary>
        Private Sub CloseColumnMenu()
            If _columnContextMenuService IsNot Nothing Then
                Try
                    _columnContextMenuService.Close()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                        ex,
                        "DRAVOLIODataGrid.ContextMenu.Close",
                        NameOf(CloseColumnMenu),
                        "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\DataGrid\Control\DRAVOLIODataGrid.Columns.vb",
                        372)
                End Try
            End If
            _columnMenuColumnIndex = -1
        End Sub

        ''' <summary>
        ''' Raised by the menu service however the menu closes, including selection of an item. The
        ''' reset and redraw remove the header highlight.
        ''' </summary>
        Private Sub OnColumnMenuClosed(sender As Object, e As EventArgs)
            _columnMenuColumnIndex = -1
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' An active drag shows its cue on the dragged column even if the pointer has moved away
        ''' from that column's edge.
        ''' </summary>
        Private Function ResolveHeaderResizeCueColumnIndex() As Integer
            If _resizingColumnIndex >= 0 Then
                Return _resizingColumnIndex
            End If

            Return _hoverResizeColumnIndex
        End Function

        ''' <summary>
        ''' Returns the right edge of the resized column after clipping to the header, or to the
        ''' viewport when no header is drawn. It returns -1 when no drag is active or the column is
        ''' clipped out of view, and Render then draws no guide.
        ''' </summary>
        Private Function ResolveColumnResizeGuideX() As Single
            If _resizingColumnIndex < 0 OrElse _lastColumnLayout Is Nothing Then
                Return -1.0F
            End If

            If _resizingColumnIndex >= _lastColumnLayout.ColumnRects.Count Then
                Return -1.0F
            End If

            Dim rawRect As SKRect = _lastColumnLayout.ColumnRects(_resizingColumnIndex)
            Dim reference As SKRect = If(_lastHeaderRect.IsEmpty, _lastColumnLayout.ViewportRectPx, _lastHeaderRect)
            rawRect.Top = reference.Top
            rawRect.Bottom = reference.Bottom
            Dim visibleRect As SKRect = _lastColumnLayout.ResolveViewportClippedRect(_resizingColumnIndex, rawRect, reference)
            If visibleRect.Width <= 0.0F Then
                Return -1.0F
            End If

            Return visibleRect.Right
        End Function

        ''' <summary>
        ''' Uses only the X coordinate, so callers must first check that the point is in the header
        ''' or rows. Hidden columns map to -1.
        ''' </summary>
        Private Function HitTestColumn(ptPx As SKPoint) As Integer
            If _lastColumnLayout Is Nothing Then
                Return -1
            End If

            Return NormalizeColumnIndex(_lastColumnLayout.HitTestColumn(ptPx.X))
        End Function

        ''' <summary>
        ''' Checks only realized, visible, resizable columns and compares against their clipped
        ''' right edges. The grab band is 5 DIP on each side, converted with the last rendered DPI.
        ''' The first matching column in realized order wins.
        ''' </summary>
        Private Function HitTestColumnResizeEdge(xPx As Single) As Integer
            If _lastColumnLayout Is Nothing Then
                Return -1
            End If

            For Each columnIndex As Integer In _lastColumnLayout.RealizedColumnIndexes
                If columnIndex < 0 OrElse columnIndex >= _view.Columns.Count OrElse columnIndex >= _lastColumnLayout.ColumnRects.Count Then
                    Continue For
                End If

                Dim column As DRAVOLIODataGridColumn = _view.Columns(columnIndex)
                If column Is Nothing OrElse Not column.IsVisible OrElse Not column.CanResize Then
                    Continue For
                End If

                Dim rawRect As SKRect = _lastColumnLayout.ColumnRects(columnIndex)
                Dim reference As SKRect = If(_lastHeaderRect.IsEmpty, _lastColumnLayout.ViewportRectPx, _lastHeaderRect)
                rawRect.Top = reference.Top
                rawRect.Bottom = reference.Bottom
                Dim visibleRect As SKRect = _lastColumnLayout.ResolveViewportClippedRect(columnIndex, rawRect, reference)
                If visibleRect.Width <= 0.0F Then
                    Continue For
                End If

                If Math.Abs(xPx - visibleRect.Right) <= DataGridTokens.ToPx(5.0F, _lastDpi) Then
                    Return columnIndex
                End If
            Next

            Return -1
        End Function

        ''' <summary>
        ''' A missing or invalid minimum falls back to 24 DIP and a missing or invalid width to 140
        ''' DIP. Widths are capped at 32768 DIP. Only if the controller accepts the drag does the
        ''' grid enter the resize state, clear the row hover and switch to the resize cursor.
        ''' </summary>
        Private Sub BeginColumnResize(columnIndex As Integer, startXpx As Single)
            If columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then
                Return
            End If

            Dim column As DRAVOLIODataGridColumn = _view.Columns(columnIndex)
            If column Is Nothing OrElse Not column.IsVisible OrElse Not column.CanResize Then
                Return
            End If

            Dim minWidthDip As Single = DRAVOLIOResizeInteractionPolicy.NormalizeMinimumDip(column.MinWidthDip, 24.0F)
            Dim initialWidthDip As Single = DRAVOLIOResizeInteractionPolicy.NormalizeWidthDip(column.WidthDip, minWidthDip, 140.0F)
            If _columnResize.Begin(columnIndex, startXpx, initialWidthDip, minWidthDip, 32768.0F, 1.0F) Then
                _resizingColumnIndex = columnIndex
                _hoverResizeColumnIndex = columnIndex
                _hoverRowIndex = -1
                UpdateColumnResizeCursor()
            End If
        End Sub

        ''' <summary>
        ''' Ends the drag if the column disappears, is hidden or loses CanResize while being
        ''' dragged. targetWidthDip starts at the current width and is given to the controller,
        ''' which reports whether a new target resulted. The column cache is invalidated because
        ''' total width and pinned layout depend on every column width.
        ''' </summary>
        Private Sub UpdateColumnResize(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext, ptPx As SKPoint)
            If _resizingColumnIndex < 0 OrElse _resizingColumnIndex >= _view.Columns.Count Then
                EndColumnResize()
                Return
            End If

            Dim column As DRAVOLIODataGridColumn = _view.Columns(_resizingColumnIndex)
            If column Is Nothing OrElse Not column.IsVisible OrElse Not column.CanResize Then
                EndColumnResize()
                Return
            End If

            Dim targetWidthDip As Single = column.WidthDip
            If _columnResize.Update(ptPx.X, SafeDpi(ctx), targetWidthDip) AndAlso
               column.SetWidthDipFromResize(targetWidthDip) Then
                _columnViewportCache.Invalidate()
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Returns False when no resize is in progress. The hover edge is recomputed at the release
        ''' point, so the resize cursor stays when the pointer is still over an edge.
        ''' </summary>
        Private Function EndColumnResize(Optional ptPx As SKPoint? = Nothing) As Boolean
            If _resizingColumnIndex < 0 AndAlso Not _columnResize.IsDragging Then
                Return False
            End If

            _columnResize.EndDrag()
            _resizingColumnIndex = -1
            _hoverResizeColumnIndex = If(ptPx.HasValue, HitTestColumnResizeEdge(ptPx.Value.X), -1)
            UpdateColumnResizeCursor()
            Return True
        End Function

        ''' <summary>
        ''' Used for Escape, a cancelled pointer and lost focus. The hover edge is cleared because
        ''' there is no release point to test against.
        ''' </summary>
        Private Function CancelColumnResize() As Boolean
            If _resizingColumnIndex < 0 AndAlso Not _columnResize.IsDragging Then
                Return False
            End If

            _columnResize.Cancel()
            _resizingColumnIndex = -1
            _hoverResizeColumnIndex = -1
            UpdateColumnResizeCursor()
            Return True
        End Function

        ''' <summary>
        ''' Shows the resize cursor while dragging or while hovering over an edge, and the normal
        ''' cursor otherwise.
        ''' </summary>
        Private Sub UpdateColumnResizeCursor()
            DRAVOLIOResizeInteractionPolicy.ApplyHorizontalResizeCursor(_resizingColumnIndex >= 0 OrElse _hoverResizeColumnIndex >= 0)
        End Sub

        Private Sub ResetColumnResizeCursor()
            DRAVOLIOResizeInteractionPolicy.ApplyHorizontalResizeCursor(False)
        End Sub

        ''' <summary>
        ''' The width is the wider of the header text in Button style and the widest Body text among
        ''' the first 128 visible rows, plus 34 DIP, kept within MinWidthDip and 360 DIP. For
        ''' example, header 60 and widest cell 180 give 214, while a widest cell of 400 gives 434,
        ''' which is capped to 360. A MinWidthDip above 360 wins over the cap. Returns False when
        ''' the width would change by less than 0.0001.
        ''' </summary>
        Private Function AutoFitColumn(columnIndex As Integer, ctx As Privarex.UI.Theming.DRAVOLIOThemeContext) As Boolean
            If ctx Is Nothing OrElse columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then
                Return False
            End If

            Dim column As DRAVOLIODataGridColumn = _view.Columns(columnIndex)
            If column Is Nothing OrElse Not column.IsVisible OrElse Not column.CanResize Then
                Return False
            End If

            Dim desiredWidthDip As Single = MeasureColumnTextWidthDip(ctx, column.HeaderText, DRAVOLIOTextStyle.Button)
            Dim scanLimit As Integer = Math.Min(_view.VisibleRowCount, 128)
            For rowIndex As Integer = 0 To scanLimit - 1
                Dim row As DRAVOLIODataGridRow = _view.GetVisibleRow(rowIndex)
                If row Is Nothing Then
                    Continue For
                End If

                desiredWidthDip = Math.Max(desiredWidthDip, MeasureColumnTextWidthDip(ctx, row.GetText(column, _view.CultureSnapshot), DRAVOLIOTextStyle.Body))
            Next

            desiredWidthDip += 34.0F
            desiredWidthDip = Math.Max(column.MinWidthDip, Math.Min(360.0F, desiredWidthDip))
            If Math.Abs(column.WidthDip - desiredWidthDip) < 0.0001F Then
                Return False
            End If

            column.WidthDip = desiredWidthDip
            Return True
        End Function

        ''' <summary>
        ''' Visits every model column; AutoFitColumn itself skips hidden and non-resizable ones.
        ''' Returns True if any width changed.
        ''' </summary>
        Private Function AutoFitAllResizableColumns(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext) As Boolean
            If ctx Is Nothing Then
                Return False
            End If

            Dim changed As Boolean = False
            For columnIndex As Integer = 0 To _view.Columns.Count - 1
                If AutoFitColumn(columnIndex, ctx) Then
                    changed = True
                End If
            Next

            Return changed
        End Function

        ''' <summary>
        ''' Measures the text on one line with unbounded width through the shared text measurer. A
        ''' missing result or a negative width gives 0.
        ''' </summary>
        Private Shared Function MeasureColumnTextWidthDip(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
            text As String,
            style As DRAVOLIOTextStyle) As Single
            Dim request As New DRAVOLIOTextMeasureRequest(
                If(text, String.Empty),
                style,
                Single.PositiveInfinity,
                False,
                ctx)
            Dim result As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.DefaultTextMeasurer.MeasureText(request)
            If result Is Nothing Then
                Return 0.0F
            End If

            Return Math.Max(0.0F, result.Size.Width)
        End Function

        Public ReadOnly Property Rows As IReadOnlyList(Of DRAVOLIODataGridRow)
            Get
                Return _view.Rows
            End Get
        End Property

        Public ReadOnly Property VisibleRowCount As Integer
            Get
                Return _view.VisibleRowCount
            End Get
        End Property

        ''' <summary>
        ''' Forwards to the view; selection is not adjusted here.
        ''' </summary>
        Public Function AddRow(ParamArray values() As Object) As DRAVOLIODataGridRow
            Return _view.AddRow(values)
        End Function

        Public Function AddRow(row As DRAVOLIODataGridRow) As DRAVOLIODataGridRow
            Return _view.AddRow(row)
        End Function

        ''' <summary>
        ''' Returns the view's deferral handle; disposing it ends the deferral.
        ''' </summary>
        Public Function BeginUpdate() As IDisposable
            Return _view.DeferRefresh()
        End Function

        ''' <summary>
        ''' The result starts as an empty read-only list, so a non-null list is returned even though
        ''' it is only assigned inside the preserved-selection action.
        ''' </summary>
        Public Function AddRows(rows As IEnumerable(Of DRAVOLIODataGridRow)) As IReadOnlyList(Of DRAVOLIODataGridRow)
            Dim added As IReadOnlyList(Of DRAVOLIODataGridRow) = New List(Of DRAVOLIODataGridRow)().AsReadOnly()
            RunWithPreservedSelection(Sub() added = _view.AddRows(rows))
            Return added
        End Function

        Public Function AddRows(valueRows As IEnumerable(Of Object())) As IReadOnlyList(Of DRAVOLIODataGridRow)
            Dim added As IReadOnlyList(Of DRAVOLIODataGridRow) = New List(Of DRAVOLIODataGridRow)().AsReadOnly()
            RunWithPreservedSelection(Sub() added = _view.AddRows(valueRows))
            Return added
        End Function

        ''' <summary>
        ''' Replaces all rows. If the previously selected row object is still present, it stays
        ''' selected; otherwise the old index is kept when in range or falls back to row 0.
        ''' </summary>
        Public Function LoadRows(rows As IEnumerable(Of DRAVOLIODataGridRow)) As DRAVOLIODataGrid
            RunWithPreservedSelection(Sub() _view.ReplaceRows(rows))
            NormalizeSelectionAfterDataChange()
            Return Me
        End Function

        Public Function LoadRows(valueRows As IEnumerable(Of Object())) As DRAVOLIODataGrid
            RunWithPreservedSelection(Sub() _view.ReplaceRows(valueRows))
            NormalizeSelectionAfterDataChange()
            Return Me
        End Function

        ''' <summary>
        ''' Filtering can remove the selected row. Normalization then keeps the old index if it is
        ''' still in range, or falls back to row 0.
        ''' </summary>
        Public Function SetFilterText(filterText As String) As DRAVOLIODataGrid
            RunWithPreservedSelection(Sub() _view.SetFilterText(filterText))
            NormalizeSelectionAfterDataChange()
            Return Me
        End Function

        ''' <summary>
        ''' "Add columns to begin" has priority over the rest. "No matching rows" appears only when
        ''' there are source rows but text or menu filtering hides them all.
        ''' </summary>
        Private Function ResolveEmptyStateText() As String
            If _view.Columns.Count = 0 Then
                Return "Add columns to begin"
            End If
            If _view.Rows.Count > 0 AndAlso (_view.FilterText.Length > 0 OrElse _view.IsFilterActive) Then
                Return "No matching rows"
            End If
            Return "No rows"
        End Function

        Private Function HitTestRow(ptPx As SKPoint) As Integer
            If Not IsPointInRowsViewport(ptPx) Then
                Return -1
            End If

            Return ResolveRowIndexFromViewportY(ptPx.Y)
        End Function

        Private Function HitTestRowSelector(ptPx As SKPoint) As Integer
            If Not IsPointInRowSelectorRows(ptPx) Then
                Return -1
            End If

            Return ResolveRowIndexFromViewportY(ptPx.Y)
        End Function

        Private Function HitTestRowFromAnyRowSurface(ptPx As SKPoint) As Integer
            If IsPointInRowsViewport(ptPx) OrElse IsPointInRowSelectorRows(ptPx) Then
                Return ResolveRowIndexFromViewportY(ptPx.Y)
            End If

            Return -1
        End Function

        ''' <summary>
        ''' Y is clamped into the rows rect, with the bottom edge at Bottom - 1 so it maps to the
        ''' last drawn pixel. The scroll offset is added and the coordinator resolves the row. For
        ''' example, with the rows top at 100, offset 360, uniform 36 px rows and y at 150, the
        ''' content Y is 410, which is row 11.
        ''' </summary>
        Private Function ResolveRowIndexFromViewportY(yPx As Single) As Integer
            If _scroll Is Nothing OrElse _lastRowsRect.IsEmpty Then
                Return -1
            End If

            Dim rowHeight As Single = Math.Max(1.0F, _lastRowHeightPx)
            Dim clampedY As Single = Math.Max(_lastRowsRect.Top, Math.Min(_lastRowsRect.Bottom - 1.0F, yPx))
            Dim contentY As Single = (clampedY - _lastRowsRect.Top) + _scroll.Offset
            Dim rowIndex As Integer = _virtualization.ResolveRowIndexAtOffset(_view.VisibleRowCount, rowHeight, contentY)
            Return NormalizeRowIndex(rowIndex)
        End Function

        ''' <summary>
        ''' Before the first Render, _scroll is Nothing and the rect is empty, so nothing is hit.
        ''' </summary>
        Private Function IsPointInRowsViewport(ptPx As SKPoint) As Boolean
            If _scroll Is Nothing OrElse _lastRowsRect.IsEmpty Then
                Return False
            End If

            Return _lastRowsRect.Contains(ptPx.X, ptPx.Y)
        End Function

        Private Function IsPointInRowSelectorRows(ptPx As SKPoint) As Boolean
            If _scroll Is Nothing OrElse _lastRowSelectorRowsRect.IsEmpty Then
                Return False
            End If

            Return _lastRowSelectorRowsRect.Contains(ptPx.X, ptPx.Y)
        End Function

        Private Function IsPointInRowSelectorHeader(ptPx As SKPoint) As Boolean
            If _lastRowSelectorHeaderRect.IsEmpty Then
                Return False
            End If

            Return _lastRowSelectorHeaderRect.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Switching to None clears the selection through SetSelectedCell, which raises
        ''' SelectionChanged if something was selected. Other modes re-normalize without raising the
        ''' event, dropping the column index in Row mode and choosing a visible column in Cell mode.
        ''' </summary>
        Public Property SelectionMode As DRAVOLIODataGridSelectionMode
            Get
                Return _selectionMode
            End Get
            Set(value As DRAVOLIODataGridSelectionMode)
                If _selectionMode = value Then
                    Return
                End If

                _selectionMode = value
                If _selectionMode = DRAVOLIODataGridSelectionMode.None Then
                    SetSelectedCell(-1, -1, True, False)
                Else
                    NormalizeSelectionAfterDataChange()
                End If
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' An out-of-range value clears the whole selection. The current column is kept, or column
        ''' 0 is tried when none is selected; a hidden column 0 normalizes to -1. SelectionChanged
        ''' is raised when anything changed.
        ''' </summary>
        Public Property SelectedRowIndex As Integer
            Get
                Return _selectedRowIndex
            End Get
            Set(value As Integer)
                SetSelectedCell(
                NormalizeRowIndex(value),
                If(_selectedColumnIndex >= 0, _selectedColumnIndex, 0),
                True,
                False)
            End Set
        End Property

        ''' <summary>
        ''' Falls back to row 0 when no row is selected, which on an empty view normalizes to -1 and
        ''' leaves nothing selected. In Row mode the column is always forced to -1.
        ''' </summary>
        Public Property SelectedColumnIndex As Integer
            Get
                Return _selectedColumnIndex
            End Get
            Set(value As Integer)
                SetSelectedCell(
                If(_selectedRowIndex >= 0, _selectedRowIndex, 0),
                NormalizeColumnIndex(value),
                True,
                False)
            End Set
        End Property

        ''' <summary>
        ''' Returns TSV for the current selection rectangle without touching the clipboard, or an
        ''' empty string when nothing is selected.
        ''' </summary>
        Public Function CopySelectionText() As String
            Return CreateClipboardText(DRAVOLIODataGridClipboardProfile.FormattedTsv)
        End Function

        ''' <summary>
        ''' Captures the selected row object before the action and publishes it in
        ''' _preservedSelectionRow so a synchronous Changed handler can follow it. After the action,
        ''' the selection is remapped to the row's new visible index. The field is cleared in
        ''' Finally, so an exception from the action propagates without leaving it set. With no
        ''' selection, no remapping happens here.
        ''' </summary>
        Private Sub RunWithPreservedSelection(action As Action)
            If action Is Nothing Then Return
            Dim preservedRow As DRAVOLIODataGridRow = ResolveSelectedRowReference()
            _preservedSelectionRow = preservedRow
            Try
                action()
                ' The view has already changed here, so selection follows the captured row even
                ' when the Changed notification is applied later through a queued UI post.
                If preservedRow IsNot Nothing Then
                    NormalizeSelectionAfterDataChange(preservedRow)
                End If
            Finally
                _preservedSelectionRow = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Turns the selected visible index into the row object, which is what survives sorting and
        ''' filtering.
        ''' </summary>
        Private Function ResolveSelectedRowReference() As DRAVOLIODataGridRow
            If _selectedRowIndex < 0 Then
                Return Nothing
            End If

            Return _view.GetVisibleRow(_selectedRowIndex)
        End Function

        ''' <summary>
        ''' Moves relative to the active cell, or to row 0 and the first visible column when nothing
        ''' is selected. Rows are clamped, so Ctrl+Up's delta of -VisibleRowCount lands on row 0.
        ''' Column steps skip hidden columns, and outside Cell mode the column is -1.
        ''' </summary>
        Private Sub MoveSelection(rowDelta As Integer, columnDelta As Integer, extendRange As Boolean)
            Dim activeRowIndex As Integer = ResolveActiveRowIndex()
            Dim activeColumnIndex As Integer = ResolveActiveColumnIndex()
            Dim nextRowIndex As Integer = ClampRowIndex(activeRowIndex + rowDelta)
            Dim nextColumnIndex As Integer = If(_selectionMode = DRAVOLIODataGridSelectionMode.Cell,
                                            StepVisibleColumnIndex(activeColumnIndex, columnDelta),
                                            -1)
            SetSelectedCell(nextRowIndex, nextColumnIndex, True, extendRange)
        End Sub

        ''' <summary>
        ''' Normalizes the target: an invalid row clears the column, and Row mode always clears the
        ''' column. The anchor moves to the new cell unless extending with a valid anchor. For
        ''' example, with anchor (2,1), a Shift+click at (5,3) keeps the anchor and selects rows 2
        ''' to 5 and columns 1 to 3. Only a real change scrolls into view, starts the move
        ''' animation, redraws and, when asked, raises SelectionChanged.
        ''' </summary>
        Private Sub SetSelectedCell(rowIndex As Integer,
                                columnIndex As Integer,
                                shouldRaiseSelectionEvent As Boolean,
                                Optional extendRange As Boolean = False,
                                Optional ensureVisible As Boolean = True)
            Dim newSelectedRowIndex As Integer = NormalizeRowIndex(rowIndex)
            Dim newSelectedColumnIndex As Integer = If(_selectionMode = DRAVOLIODataGridSelectionMode.Row,
                                                   -1,
                                                   NormalizeColumnIndex(columnIndex))
            If newSelectedRowIndex < 0 Then
                newSelectedColumnIndex = -1
            End If

            Dim newAnchorRowIndex As Integer = _selectionAnchorRowIndex
            Dim newAnchorColumnIndex As Integer = _selectionAnchorColumnIndex
            If newSelectedRowIndex < 0 OrElse Not extendRange OrElse Not HasValidSelectionAnchor() Then
                newAnchorRowIndex = newSelectedRowIndex
                newAnchorColumnIndex = newSelectedColumnIndex
            End If

            If _selectedRowIndex <> newSelectedRowIndex OrElse
               _selectedColumnIndex <> newSelectedColumnIndex OrElse
               _selectionAnchorRowIndex <> newAnchorRowIndex OrElse
               _selectionAnchorColumnIndex <> newAnchorColumnIndex Then
                Dim previousRowIndex As Integer = _selectedRowIndex
                Dim previousColumnIndex As Integer = _selectedColumnIndex
                _selectedRowIndex = newSelectedRowIndex
                _selectedColumnIndex = newSelectedColumnIndex
                _selectionAnchorRowIndex = newAnchorRowIndex
                _selectionAnchorColumnIndex = newAnchorColumnIndex
                If ensureVisible Then
                    EnsureSelectedVisible()
                End If
                StartSelectionMotion(previousRowIndex, previousColumnIndex, newSelectedRowIndex, newSelectedColumnIndex, extendRange)
                InvalidateVisual()
                If shouldRaiseSelectionEvent Then
                    RaiseSelectionChangedSafely()
                End If
            End If
        End Sub

        ''' <summary>
        ''' A SelectionChanged handler that changes the selection again gets the new state applied
        ''' but no nested event. The suppression is recorded in a flag that stays set for
        ''' diagnostics.
        ''' </summary>
        Private Sub RaiseSelectionChangedSafely()
            If _selectionChangedEventDepth > 0 Then
                _selectionChangedReentrancySuppressed = True
                Return
            End If

            _selectionChangedEventDepth += 1
            Try
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            Finally
                _selectionChangedEventDepth -= 1
            End Try
        End Sub

        ''' <summary>
        ''' Used by the row selector gutter. In Cell mode a whole row is expressed as a rectangle
        ''' from the first to the last visible column; extendRows keeps the existing anchor row.
        ''' Scrolling is skipped on both axes; otherwise the active cell in the last visible column
        ''' would pull the horizontal viewport to the far right.
        ''' </summary>
        Private Sub SetSelectedRowRange(rowIndex As Integer,
                                    shouldRaiseSelectionEvent As Boolean,
                                    Optional extendRows As Boolean = False)
            Dim normalizedRowIndex As Integer = NormalizeRowIndex(rowIndex)
            If normalizedRowIndex < 0 Then Return

            If _selectionMode = DRAVOLIODataGridSelectionMode.Row Then
                SetSelectedCell(normalizedRowIndex, -1, shouldRaiseSelectionEvent, extendRows)
                Return
            End If

            If _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                Dim firstVisibleColumn As Integer = GetFirstVisibleColumnIndex()
                Dim lastVisibleColumn As Integer = GetLastVisibleColumnIndex()
                If firstVisibleColumn < 0 OrElse lastVisibleColumn < 0 Then Return

                Dim anchorRowIndex As Integer = If(extendRows AndAlso
                                                NormalizeRowIndex(_selectionAnchorRowIndex) >= 0,
                                                _selectionAnchorRowIndex,
                                                normalizedRowIndex)
                _selectionAnchorRowIndex = anchorRowIndex
                _selectionAnchorColumnIndex = firstVisibleColumn
                SetSelectedCell(normalizedRowIndex, lastVisibleColumn, shouldRaiseSelectionEvent, True, False)
            End If
        End Sub

        ''' <summary>
        ''' Runs after any data change and raises no event. A preserved row that is still visible
        ''' takes its new index; otherwise the old index stays if in range, or becomes row 0 when
        ''' rows exist. An invalid column falls back to the first visible column. With a preserved
        ''' row the range collapses onto the active cell; otherwise a valid anchor survives. For
        ''' example, a row selected at index 7 that sorting moves to index 2 ends up selected at 2
        ''' with anchor 2.
        ''' </summary>
        Private Sub NormalizeSelectionAfterDataChange(Optional preservedSelectionRow As DRAVOLIODataGridRow = Nothing)
            StopSelectionMotion()
            If _selectionMode = DRAVOLIODataGridSelectionMode.None Then
                _selectedRowIndex = -1
                _selectedColumnIndex = -1
                _selectionAnchorRowIndex = -1
                _selectionAnchorColumnIndex = -1
                Return
            End If

            If preservedSelectionRow IsNot Nothing Then
                Dim preservedVisibleIndex As Integer = _view.GetVisibleIndexOfRow(preservedSelectionRow)
                If preservedVisibleIndex >= 0 Then
                    _selectedRowIndex = preservedVisibleIndex
                End If
            End If

            _selectedRowIndex = NormalizeRowIndex(_selectedRowIndex)
            If _selectedRowIndex = -1 AndAlso _view.VisibleRowCount > 0 Then
                _selectedRowIndex = 0
            End If

            If _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                _selectedColumnIndex = NormalizeColumnIndex(_selectedColumnIndex)
                If _selectedColumnIndex = -1 Then
                    _selectedColumnIndex = GetFirstVisibleColumnIndex()
                End If
            Else
                _selectedColumnIndex = -1
            End If

            If preservedSelectionRow IsNot Nothing Then
                _selectionAnchorRowIndex = _selectedRowIndex
                _selectionAnchorColumnIndex = If(_selectionMode = DRAVOLIODataGridSelectionMode.Cell, _selectedColumnIndex, -1)
                Return
            End If

            _selectionAnchorRowIndex = NormalizeRowIndex(_selectionAnchorRowIndex)
            If _selectionAnchorRowIndex = -1 Then
                _selectionAnchorRowIndex = _selectedRowIndex
            End If
            If _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                _selectionAnchorColumnIndex = NormalizeColumnIndex(_selectionAnchorColumnIndex)
                If _selectionAnchorColumnIndex = -1 Then
                    _selectionAnchorColumnIndex = _selectedColumnIndex
                End If
            Else
                _selectionAnchorColumnIndex = -1
            End If
        End Sub

        ''' <summary>
        ''' Rejects rather than clamps: anything outside 0 to VisibleRowCount - 1 becomes -1.
        ''' </summary>
        Private Function NormalizeRowIndex(value As Integer) As Integer
            If value < 0 OrElse value >= _view.VisibleRowCount Then
                Return -1
            End If
            Return value
        End Function

        ''' <summary>
        ''' Also rejects null and hidden columns, so any non-negative result is a column that can be
        ''' drawn and hit.
        ''' </summary>
        Private Function NormalizeColumnIndex(value As Integer) As Integer
            If value < 0 OrElse value >= _view.Columns.Count Then
                Return -1
            End If
            Dim column As DRAVOLIODataGridColumn = _view.Columns(value)
            If column Is Nothing OrElse Not column.IsVisible Then
                Return -1
            End If
            Return value
        End Function

        ''' <summary>
        ''' Clamps into range instead of rejecting, and returns -1 only for an empty view.
        ''' </summary>
        Private Function ClampRowIndex(value As Integer) As Integer
            If _view.VisibleRowCount <= 0 Then
                Return -1
            End If
            If value < 0 Then Return 0
            If value >= _view.VisibleRowCount Then Return _view.VisibleRowCount - 1
            Return value
        End Function

        Private Function ResolveActiveRowIndex() As Integer
            If _selectedRowIndex >= 0 Then
                Return _selectedRowIndex
            End If
            Return ClampRowIndex(0)
        End Function

        Private Function ResolveActiveColumnIndex() As Integer
            If _selectionMode <> DRAVOLIODataGridSelectionMode.Cell Then
                Return -1
            End If
            Dim normalized As Integer = NormalizeColumnIndex(_selectedColumnIndex)
            If normalized >= 0 Then
                Return normalized
            End If
            Return GetFirstVisibleColumnIndex()
        End Function

        Private Function GetFirstVisibleColumnIndex() As Integer
            For i As Integer = 0 To _view.Columns.Count - 1
                Dim column As DRAVOLIODataGridColumn = _view.Columns(i)
                If column IsNot Nothing AndAlso column.IsVisible Then
                    Return i
                End If
            Next
            Return -1
        End Function

        Private Function GetLastVisibleColumnIndex() As Integer
            For i As Integer = _view.Columns.Count - 1 To 0 Step -1
                Dim column As DRAVOLIODataGridColumn = _view.Columns(i)
                If column IsNot Nothing AndAlso column.IsVisible Then
                    Return i
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Each unit of delta moves to the next visible column in that direction and skips hidden
        ''' ones. Running off either end returns the first or last visible column, which is how
        ''' Ctrl+Left and Ctrl+Right reach the edges. For example, with columns 0 to 4, column 2
        ''' hidden, current 1 and delta +1, the result is 3. An invalid start is first replaced by
        ''' the last visible column for negative deltas or the first for positive ones.
        ''' </summary>
        Private Function StepVisibleColumnIndex(currentColumnIndex As Integer, delta As Integer) As Integer
            If _selectionMode <> DRAVOLIODataGridSelectionMode.Cell Then
                Return -1
            End If

            If delta = 0 Then
                Return NormalizeColumnIndex(currentColumnIndex)
            End If

            Dim activeColumnIndex As Integer = NormalizeColumnIndex(currentColumnIndex)
            If activeColumnIndex < 0 Then
                activeColumnIndex = If(delta < 0, GetLastVisibleColumnIndex(), GetFirstVisibleColumnIndex())
            End If
            If activeColumnIndex < 0 Then
                Return -1
            End If

            Dim [step] As Integer = If(delta < 0, -1, 1)
            Dim remaining As Integer = Math.Abs(delta)
            Dim targetColumnIndex As Integer = activeColumnIndex
            While remaining > 0
                Dim probeIndex As Integer = targetColumnIndex
                Do
                    probeIndex += [step]
                    If probeIndex < 0 Then
                        Return GetFirstVisibleColumnIndex()
                    End If
                    If probeIndex >= _view.Columns.Count Then
                        Return GetLastVisibleColumnIndex()
                    End If
                Loop While NormalizeColumnIndex(probeIndex) < 0
                targetColumnIndex = probeIndex
                remaining -= 1
            End While

            Return NormalizeColumnIndex(targetColumnIndex)
        End Function

        ''' <summary>
        ''' The anchor row must still be a visible row. In Cell mode the anchor column must also be
        ''' a visible column.
        ''' </summary>
        Private Function HasValidSelectionAnchor() As Boolean
            If NormalizeRowIndex(_selectionAnchorRowIndex) < 0 Then
                Return False
            End If
            If _selectionMode = DRAVOLIODataGridSelectionMode.Row Then
                Return True
            End If
            Return NormalizeColumnIndex(_selectionAnchorColumnIndex) >= 0
        End Function

        ''' <summary>
        ''' Steps by the number of whole rows that fit, minus one, so a page keeps one row of
        ''' context. For example, a 400 px rows area with 36 px rows gives 11 - 1 = 10. The step is
        ''' never below 1, and is 8 before the first Render.
        ''' </summary>
        Private Function ResolveKeyboardPageRowStep() As Integer
            If _lastRowsRect.IsEmpty OrElse _lastRowHeightPx <= 0.0F Then
                Return 8
            End If

            Return Math.Max(1, CInt(Math.Floor(CDbl(_lastRowsRect.Height / _lastRowHeightPx))) - 1)
        End Function

        ''' <summary>
        ''' Anchors at row 0 (and the first visible column in Cell mode) and extends to the last row
        ''' and last visible column, raising SelectionChanged. It does nothing on an empty view, or
        ''' in Cell mode when no column is visible.
        ''' </summary>
        Private Sub SelectAllVisible()
            If _view.VisibleRowCount <= 0 Then
                Return
            End If

            Dim anchorColumnIndex As Integer = If(_selectionMode = DRAVOLIODataGridSelectionMode.Cell,
                                              GetFirstVisibleColumnIndex(),
                                              -1)
            Dim lastColumnIndex As Integer = If(_selectionMode = DRAVOLIODataGridSelectionMode.Cell,
                                            GetLastVisibleColumnIndex(),
                                            -1)

            If _selectionMode = DRAVOLIODataGridSelectionMode.Cell AndAlso (anchorColumnIndex < 0 OrElse lastColumnIndex < 0) Then
                Return
            End If

            _selectionAnchorRowIndex = 0
            _selectionAnchorColumnIndex = anchorColumnIndex
            SetSelectedCell(_view.VisibleRowCount - 1, lastColumnIndex, True, True)
        End Sub

        ''' <summary>
        ''' Produces an ordered rectangle from the anchor, or from the active cell when the anchor
        ''' is invalid. Rows are -1 when either corner is missing. Columns are model indexes and are
        ''' -1 in Row mode or when either corner column is not visible.
        ''' </summary>
        Private Sub ResolveSelectionRange(ByRef rowStart As Integer,
                                      ByRef rowEnd As Integer,
                                      ByRef columnStart As Integer,
                                      ByRef columnEnd As Integer)
            Dim anchorRowIndex As Integer = If(HasValidSelectionAnchor(), _selectionAnchorRowIndex, _selectedRowIndex)
            Dim anchorColumnIndex As Integer = If(HasValidSelectionAnchor(), _selectionAnchorColumnIndex, _selectedColumnIndex)
            Dim activeRowIndex As Integer = _selectedRowIndex
            Dim activeColumnIndex As Integer = _selectedColumnIndex

            rowStart = Math.Min(anchorRowIndex, activeRowIndex)
            rowEnd = Math.Max(anchorRowIndex, activeRowIndex)
            If rowStart < 0 OrElse rowEnd < 0 Then
                rowStart = -1
                rowEnd = -1
            End If

            If _selectionMode = DRAVOLIODataGridSelectionMode.Row Then
                columnStart = -1
                columnEnd = -1
                Return
            End If

            anchorColumnIndex = NormalizeColumnIndex(anchorColumnIndex)
            activeColumnIndex = NormalizeColumnIndex(activeColumnIndex)
            If anchorColumnIndex < 0 OrElse activeColumnIndex < 0 Then
                columnStart = -1
                columnEnd = -1
                Return
            End If

            columnStart = Math.Min(anchorColumnIndex, activeColumnIndex)
            columnEnd = Math.Max(anchorColumnIndex, activeColumnIndex)
        End Sub

        ''' <summary>
        ''' Returns an empty string when nothing is selected or the range has no rows. In Row mode
        ''' the builder is told to copy whole rows.
        ''' </summary>
        Private Function CreateClipboardText(profile As DRAVOLIODataGridClipboardProfile) As String
            If _selectedRowIndex < 0 OrElse _view.VisibleRowCount <= 0 Then
                Return String.Empty
            End If

            Dim rowStart As Integer
            Dim rowEnd As Integer
            Dim columnStart As Integer
            Dim columnEnd As Integer
            ResolveSelectionRange(rowStart, rowEnd, columnStart, columnEnd)
            If rowStart < 0 OrElse rowEnd < rowStart Then
                Return String.Empty
            End If

            Return DRAVOLIODataGridClipboardBuilder.BuildVisibleRange(
                _view,
                rowStart,
                rowEnd,
                columnStart,
                columnEnd,
                _selectionMode = DRAVOLIODataGridSelectionMode.Row,
                profile)
        End Function

        ''' <summary>
        ''' State of the move animation from the previous active cell to the new one. The renderer
        ''' receives the endpoints and progress, and progress 1 means the selection is drawn at
        ''' rest.
        ''' </summary>
        Private _selectionMotionRunner As DRAVOLIOMotionTimelineRunner
        Private _selectionMotionFromRowIndex As Integer = -1
        Private _selectionMotionFromColumnIndex As Integer = -1
        Private _selectionMotionToRowIndex As Integer = -1
        Private _selectionMotionToColumnIndex As Integer = -1
        Private _selectionMotionProgress As Single = 1.0F
        Private _hasSelectionMotion As Boolean

        ''' <summary>
        ''' Animates only a single move between two valid cells. Range extension, None mode, moves
        ''' from or to no selection, and moves that end on the same cell snap instead. Row mode
        ''' animates rows only. When the motion plan says not to animate, completion runs
        ''' immediately, so the state always ends at progress 1.
        ''' </summary>
        Private Sub StartSelectionMotion(previousRowIndex As Integer,
                                     previousColumnIndex As Integer,
                                     nextRowIndex As Integer,
                                     nextColumnIndex As Integer,
                                     extendRange As Boolean)
            StopSelectionMotion()

            If extendRange OrElse _selectionMode = DRAVOLIODataGridSelectionMode.None Then
                _hasSelectionMotion = False
                _selectionMotionProgress = 1.0F
                Return
            End If

            If previousRowIndex < 0 OrElse nextRowIndex < 0 Then
                _hasSelectionMotion = False
                _selectionMotionProgress = 1.0F
                Return
            End If

            If _selectionMode = DRAVOLIODataGridSelectionMode.Row Then
                previousColumnIndex = -1
                nextColumnIndex = -1
            End If

            If previousRowIndex = nextRowIndex AndAlso previousColumnIndex = nextColumnIndex Then
                _hasSelectionMotion = False
                _selectionMotionProgress = 1.0F
                Return
            End If

            _selectionMotionFromRowIndex = previousRowIndex
            _selectionMotionFromColumnIndex = previousColumnIndex
            _selectionMotionToRowIndex = nextRowIndex
            _selectionMotionToColumnIndex = nextColumnIndex
            _selectionMotionProgress = 0.0F
            _hasSelectionMotion = True

            Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(
                DRAVOLIOMotionTokenId.SelectionMove,
                0.0F,
                1.0F)
            If Not plan.ShouldAnimate Then
                CompleteSelectionMotionFrame(Nothing)
                Return
            End If

            _selectionMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "DRAVOLIODataGrid.Selection",
                plan,
                AddressOf InvalidateVisual,
                AddressOf ApplySelectionMotionFrame,
                AddressOf CompleteSelectionMotionFrame,
                Nothing)
            _selectionMotionRunner.Start()
        End Sub

        ''' <summary>
        ''' Keeps the timeline's value within the valid progress range before the renderer
        ''' interpolates with it.
        ''' </summary>
        Private Sub ApplySelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            _selectionMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Also used directly when no animation runs. It leaves progress at 1 and drops the runner
        ''' so IsSelectionMotionActive turns False.
        ''' </summary>
        Private Sub CompleteSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            _selectionMotionProgress = 1.0F
            _hasSelectionMotion = False
            _selectionMotionRunner = Nothing
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Called before any data change or new motion, so an animation never interpolates between
        ''' indexes from an old view.
        ''' </summary>
        Private Sub StopSelectionMotion()
            If _selectionMotionRunner IsNot Nothing Then
                _selectionMotionRunner.Dispose()
                _selectionMotionRunner = Nothing
            End If
            _hasSelectionMotion = False
            _selectionMotionProgress = 1.0F
            _selectionMotionFromRowIndex = -1
            _selectionMotionFromColumnIndex = -1
            _selectionMotionToRowIndex = -1
            _selectionMotionToColumnIndex = -1
        End Sub

        ''' <summary>
        ''' The renderer interpolates only while the runner is still running; otherwise the endpoint
        ''' fields are not used.
        ''' </summary>
        Private Function IsSelectionMotionActive() As Boolean
            Return _hasSelectionMotion AndAlso
               _selectionMotionRunner IsNot Nothing AndAlso
               _selectionMotionRunner.IsRunning
        End Function

        ''' <summary>
        ''' rowIndex is a visible-row index and columnIndex a model index. Read-only or hidden
        ''' columns cannot be edited. Asking for the cell already being edited returns True. An edit
        ''' in another cell must commit first, and a failed commit keeps that edit open and refuses
        ''' the new one. On success the cell is selected, raising SelectionChanged.
        ''' </summary>
        Public Function BeginCellEdit(rowIndex As Integer, columnIndex As Integer) As Boolean
            Dim row As DRAVOLIODataGridRow = _view.GetVisibleRow(rowIndex)
            If row Is Nothing Then Return False
            If columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then Return False

            Dim column As DRAVOLIODataGridColumn = _view.Columns(columnIndex)
            If column Is Nothing OrElse column.IsReadOnly OrElse Not column.IsVisible Then Return False
            If IsCellEditActive(rowIndex, columnIndex) Then Return True
            If IsCellEditActive() AndAlso Not CommitActiveCellEdit() Then Return False

            Dim address As New DRAVOLIODataGridCellAddress(rowIndex, columnIndex)
            Dim originalValue As Object = row.GetValue(column.Key)
            Dim session As DRAVOLIODataGridCellEditSession = DRAVOLIODataGridCellEditSession.Begin(address, column, originalValue, _view.CultureSnapshot)
            If session Is Nothing Then Return False
            _editingAddress = address
            _editingOriginalValue = originalValue
            _editSession = session
            SetSelectedCell(rowIndex, columnIndex, True)
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Writes through the view inside RunWithPreservedSelection. A rejected value keeps the
        ''' edit open and puts a validation message on the session. On success, the edit state is
        ''' cleared before CellValueChanged is raised, so handlers see no active edit. The event
        ''' carries the address captured at BeginCellEdit and the value exactly as passed.
        ''' </summary>
        Public Function CommitCellEdit(value As Object) As Boolean
            If _editingAddress Is Nothing OrElse Not _editingAddress.IsValid Then Return False

            Dim address As DRAVOLIODataGridCellAddress = _editingAddress
            Dim originalValue As Object = _editingOriginalValue
            Dim accepted As Boolean
            RunWithPreservedSelection(Sub() accepted = _view.TrySetCellValue(address.RowIndex, address.ColumnIndex, value))
            If Not accepted Then
                If _editSession IsNot Nothing Then
                    _editSession.SetValidationFailure("The cell cannot accept this value.")
                End If
                InvalidateVisual()
                Return False
            End If

            _editingAddress = Nothing
            _editingOriginalValue = Nothing
            _editSession = Nothing
            InvalidateVisual()
            RaiseCellValueChangedSafely(New DRAVOLIODataGridCellValueChangedEventArgs(
                address,
                originalValue,
                value))
            Return True
        End Function

        ''' <summary>
        ''' A CellValueChanged handler that commits another edit still has that value written, but
        ''' no nested event is raised; the suppression stays recorded for diagnostics.
        ''' </summary>
        Private Sub RaiseCellValueChangedSafely(args As DRAVOLIODataGridCellValueChangedEventArgs)
            If _cellValueChangedEventDepth > 0 Then
                _cellValueChangedReentrancySuppressed = True
                Return
            End If

            _cellValueChangedEventDepth += 1
            Try
                RaiseEvent CellValueChanged(Me, args)
            Finally
                _cellValueChangedEventDepth -= 1
            End Try
        End Sub

        ''' <summary>
        ''' Discards the edit without writing anything. With no active edit it only requests a
        ''' redraw.
        ''' </summary>
        Public Sub CancelCellEdit()
            _editingAddress = Nothing
            _editingOriginalValue = Nothing
            _editSession = Nothing
            InvalidateVisual()
        End Sub

        Private Function IsCellEditActive() As Boolean
            Return _editSession IsNot Nothing AndAlso _editingAddress IsNot Nothing AndAlso _editingAddress.IsValid
        End Function

        Private Function IsCellEditActive(rowIndex As Integer, columnIndex As Integer) As Boolean
            If Not IsCellEditActive() Then Return False
            Return _editingAddress.RowIndex = rowIndex AndAlso _editingAddress.ColumnIndex = columnIndex
        End Function

        ''' <summary>
        ''' Returns True when no edit is active, so callers can commit unconditionally. Returns
        ''' False when the session cannot produce a value or the view rejects it; the edit then
        ''' stays open showing its validation state.
        ''' </summary>
        Private Function CommitActiveCellEdit() As Boolean
            If Not IsCellEditActive() Then Return True

            Dim commitValue As Object = Nothing
            Dim validation As DRAVOLIODataGridCellEditValidationResult = Nothing
            If Not _editSession.TryResolveCommitValue(commitValue, validation) Then
                InvalidateVisual()
                Return False
            End If

            If Not CommitCellEdit(commitValue) Then
                InvalidateVisual()
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' While editing, the grid handles every key here first. Enter commits; if the commit
        ''' fails, the edit stays open with its message. Tab moves to the next or previous visible
        ''' column only after a successful commit. Ctrl+V pastes into the session, and Ctrl+C copies
        ''' the selected text or, with no selection, the whole text. Keys the session does not
        ''' handle return False.
        ''' </summary>
        Private Function HandleActiveEditKeyDown(keyCode As Keys,
                                             controlPressed As Boolean,
                                             shiftPressed As Boolean) As Boolean
            If Not IsCellEditActive() Then Return False

            Select Case keyCode
                Case Keys.Enter
                    CommitActiveCellEdit()
                    Return True
                Case Keys.Escape
                    CancelCellEdit()
                    Return True
                Case Keys.Tab
                    If Not CommitActiveCellEdit() Then Return True
                    MoveSelection(0, If(shiftPressed, -1, 1), False)
                    Return True
                Case Keys.V
                    If controlPressed Then
                        If Clipboard.ContainsText() Then
                            _editSession.PasteText(Clipboard.GetText())
                            InvalidateVisual()
                        End If
                        Return True
                    End If
                Case Keys.C
                    If controlPressed Then
                        Dim clipboardText As String = If(_editSession.HasSelection,
                                                     _editSession.SelectedText,
                                                     _editSession.Text)
                        If clipboardText.Length > 0 Then
                            Clipboard.SetText(clipboardText)
                        End If
                        Return True
                    End If
            End Select

            If _editSession.HandleKeyDown(keyCode, controlPressed, shiftPressed) Then
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Copies the session state into a value the renderer draws in place of the cell text, or
        ''' Nothing when no edit is active.
        ''' </summary>
        Private Function CreateEditPresentation() As DRAVOLIODataGridCellEditPresentation
            If Not IsCellEditActive() Then
                Return Nothing
            End If

            Return New DRAVOLIODataGridCellEditPresentation(
            _editingAddress.RowIndex,
            _editingAddress.ColumnIndex,
            _editSession.Text,
            _editSession.CaretIndex,
            _editSession.SelectionStart,
            _editSession.SelectionLength,
            _editSession.IsDirty,
            _editSession.HasValidationError,
            _editSession.ValidationMessage)
        End Function

        ''' <summary>
        ''' The invariant culture keeps the key stable for the double-click tracker; for example,
        ''' row 12, column 3 gives "12:3".
        ''' </summary>
        Private Shared Function CreateCellDoubleClickKey(rowIndex As Integer, columnIndex As Integer) As String
            Return rowIndex.ToString(Globalization.CultureInfo.InvariantCulture) & ":" & columnIndex.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Values pass through the shared data-grid extent normalization before being stored.
        ''' Changes under 0.0001 are ignored, so repeated identical assignments cause no redraw.
        ''' </summary>
        Public Property RowHeightDip As Single
            Get
                Return _rowHeightDip
            End Get
            Set(value As Single)
                Dim normalized As Single = DRAVOLIOIntrinsicControlSizeMetrics.NormalizeDataGridExtent(value, False)
                If Math.Abs(_rowHeightDip - normalized) < 0.0001F Then Return
                _rowHeightDip = normalized
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Normalized like RowHeightDip, with the header flag set.
        ''' </summary>
        Public Property HeaderHeightDip As Single
            Get
                Return _headerHeightDip
            End Get
            Set(value As Single)
                Dim normalized As Single = DRAVOLIOIntrinsicControlSizeMetrics.NormalizeDataGridExtent(value, True)
                If Math.Abs(_headerHeightDip - normalized) < 0.0001F Then Return
                _headerHeightDip = normalized
                InvalidateVisual()
            End Set
        End Property


        ''' <summary>
        ''' Does nothing for a missing canvas or context, or for bounds of 1 px or less. Every pass
        ''' recomputes and caches all hit rectangles and the column layout in the order the input
        ''' handlers depend on. The header is drawn before the vertical scroll update, only realized
        ''' rows are drawn, and the scrollbar is drawn last so it sits on top.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas,
                                   ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                   pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            ' Scroll adapter invalidations raised during this pass are counted instead of
            ' invalidating again, since the scrollbar is drawn later in the same pass.
            EnterRenderInvalidationCoalescingScope()
            Try
                ' A new runtime environment stamp can change culture-dependent data, which drops
                ' the cached layout and re-normalizes selection before anything is measured.
                ApplyRuntimeEnvironmentStamp(ctx)
                EnsureScroll(ctx)

                Dim gridPlan As DRAVOLIODataGridLayoutPlan = DRAVOLIODataGridLayoutPlan.Create(
                    ctx,
                    pixelBounds,
                    SizeIntent,
                    _headerHeightDip,
                    _rowHeightDip)
                Dim dpi As Single = gridPlan.MetricDpi
                _lastDpi = dpi
                Dim headerHeightPx As Single = gridPlan.HeaderHeightPx
                Dim rowHeightPx As Single = gridPlan.RowHeightPx
                _lastRowHeightPx = rowHeightPx
                Dim surfaceRect As SKRect = pixelBounds
                surfaceRect.Inflate(-gridPlan.SurfaceInsetPx, -gridPlan.SurfaceInsetPx)

                DRAVOLIODataGridRenderer.DrawSurface(canvas, ctx, surfaceRect, _dataGridContract)
                Dim contentRect As SKRect = surfaceRect
                contentRect.Inflate(-gridPlan.ContentInsetPx, -gridPlan.ContentInsetPx)
                ' Too small to lay out. Only the surface has been drawn, and the cached rects keep
                ' their values from the previous pass.
                If contentRect.Width <= 4.0F OrElse contentRect.Height <= 4.0F Then Return

                ' The gutter is drawn only when the plan asks for it, and then only if
                ' ResolveRowSelectorGutterWidthPx returns a non-zero width. Everything to its
                ' right belongs to the grid proper.
                Dim rowSelectorWidthPx As Single = If(gridPlan.ShowRowSelector,
                                                  ResolveRowSelectorGutterWidthPx(contentRect, dpi),
                                                  0.0F)
                Dim gridContentLeftPx As Single = contentRect.Left + rowSelectorWidthPx
                Dim headerBottomPx As Single = Math.Min(contentRect.Bottom, contentRect.Top + headerHeightPx)
                Dim rowsLayoutRect As New SKRect(gridContentLeftPx, headerBottomPx, contentRect.Right, contentRect.Bottom)
                ' The summary is read only when the footer is enabled. A skipped Automatic
                ' preparation can still produce a diagnostic row through
                ' ResolveSummaryFooterPresentationRow.
                Dim summarySnapshot As DRAVOLIODataGridSummarySnapshot =
                    If(IsSummaryFooterEnabledForLayout(gridPlan), _view.ReadVisibleSummarySnapshot(), DRAVOLIODataGridSummarySnapshot.Empty)
                Dim summaryRow As DRAVOLIODataGridSummaryRow = If(IsSummaryFooterEnabledForLayout(gridPlan), summarySnapshot.Row, Nothing)
                Dim summaryPresentationRow As DRAVOLIODataGridSummaryRow = If(IsSummaryFooterEnabledForLayout(gridPlan), ResolveSummaryFooterPresentationRow(summaryRow), DRAVOLIODataGridSummaryRow.Empty)
                ' The footer height is taken from the bottom of the rows area before the scroll
                ' rail is laid out, so the scrollbar never runs beside the footer.
                Dim summaryFooterHeightPx As Single = ResolveSummaryFooterHeightPx(summaryPresentationRow, rowsLayoutRect, rowHeightPx, dpi)
                Dim rowsScrollHostRect As SKRect = ResolveRowsScrollHostRect(rowsLayoutRect, summaryFooterHeightPx)
                ' Splits the scroll host into the rail and the content, so the rows, header and
                ' footer widths all exclude the rail.
                Dim scrollRailMetrics As ScrollRailPolicy.Metrics = ScrollRailPolicy.Build(rowsScrollHostRect, dpi)
                _lastScrollRailRect = scrollRailMetrics.RailRect
                _lastRowsRect = scrollRailMetrics.ContentRect
                _lastFooterRect = ResolveSummaryFooterRect(_lastRowsRect, rowsLayoutRect, summaryFooterHeightPx)
                _lastHeaderRect = New SKRect(
                _lastRowsRect.Left,
                contentRect.Top,
                _lastRowsRect.Right,
                headerBottomPx)
                _lastRowSelectorHeaderRect = ResolveRowSelectorHeaderRect(contentRect, gridContentLeftPx, headerBottomPx)
                _lastRowSelectorRowsRect = ResolveRowSelectorRowsRect(contentRect, gridContentLeftPx, _lastRowsRect)
                _lastRowSelectorFooterRect = ResolveRowSelectorFooterRect(contentRect, gridContentLeftPx, _lastFooterRect)

                ' Spans from the header top to the content bottom, so each column rect can be
                ' stretched to the header, the rows or the footer and clipped against the same
                ' viewport.
                Dim columnViewportRect As New SKRect(
                _lastRowsRect.Left,
                contentRect.Top,
                _lastRowsRect.Right,
                contentRect.Bottom)
                ' Pinned leading columns stay fixed, and only the remaining width scrolls. For
                ' example, a total of 1200 px with 200 px pinned and an 800 px viewport gives the
                ' horizontal viewport 1000 px of content in 600 px.
                _lastColumnContentWidthPx = _columnViewportCache.ResolveTotalWidthPx(_view.Columns, dpi)
                Dim pinnedLeadingColumnCount As Integer =
                    _columnViewportCache.ResolvePinnedLeadingColumnCount(_view.Columns, _lastColumnContentWidthPx, columnViewportRect.Width, dpi)
                Dim pinnedViewportWidthPx As Single = _columnViewportCache.ResolvePinnedWidthPx(_view.Columns, pinnedLeadingColumnCount, dpi)
                Dim scrollableContentWidthPx As Single = Math.Max(0.0F, _lastColumnContentWidthPx - pinnedViewportWidthPx)
                Dim scrollableViewportWidthPx As Single = Math.Max(0.0F, columnViewportRect.Width - pinnedViewportWidthPx)


                ' A True result means the horizontal viewport changed. The layout is then resolved
                ' from the new offset just below.
                If UpdateHorizontalViewportWithoutRenderInvalidate(scrollableContentWidthPx, scrollableViewportWidthPx) Then
                    _lastColumnLayout = Nothing
                End If
                _lastColumnLayout = _columnViewportCache.ResolveLayout(
                    _view.Columns,
                    columnViewportRect,
                    dpi,
                    _horizontalViewport.OffsetPx,
                    pinnedLeadingColumnCount)
                ' Moving the viewport to show the selected column changes the offset, so the
                ' layout is resolved again before anything is drawn with it.
                If EnsureSelectedColumnVisible() Then
                    _lastColumnLayout = _columnViewportCache.ResolveLayout(
                        _view.Columns,
                        columnViewportRect,
                        dpi,
                        _horizontalViewport.OffsetPx,
                        pinnedLeadingColumnCount)
                End If

                If gridPlan.ShowHeader Then
                    DRAVOLIODataGridRenderer.DrawRowSelectorHeader(canvas, ctx, _lastRowSelectorHeaderRect)
                    DRAVOLIODataGridRenderer.DrawHeader(
                    canvas,
                    ctx,
                    _view,
                    _lastColumnLayout,
                    _lastHeaderRect,
                    _view.SortColumnKey,
                    _view.SortDirection,
                    _hoverHeaderColumnIndex,
                    _columnMenuColumnIndex,
                    ResolveHeaderResizeCueColumnIndex(),
                    _selectedColumnIndex,
                    _selectionAnchorColumnIndex,
                    _selectionMode,
                    HasHorizontalOverflowBefore(),
                    HasHorizontalOverflowAfter())
                End If

                ' The scroll adapter gets the total row extent and the host rect, which includes
                ' the rail. Any invalidation it requests here is coalesced.
                Dim contentExtent As Single =
                    _virtualization.ResolveTotalExtent(_view.VisibleRowCount, rowHeightPx)
                _scroll.Update(rowsScrollHostRect, dpi, contentExtent)

                ' An empty view draws an empty gutter and the empty-state text, then returns
                ' before the footer and the resize guide.
                If _view.VisibleRowCount = 0 Then
                    DRAVOLIODataGridRenderer.DrawRowSelectorRows(
                    canvas,
                    ctx,
                    _lastRowSelectorRowsRect,
                    -1,
                    -1,
                    0.0F,
                    rowHeightPx,
                    _selectedRowIndex,
                    _selectionAnchorRowIndex,
                    _hoverRowIndex,
                    _selectionMode,
                    False,
                    -1,
                    -1,
                    1.0F)
                    DRAVOLIODataGridRenderer.DrawEmptyState(canvas, ctx, _lastRowsRect, ResolveEmptyStateText())
                    _scroll.Draw(canvas, _isOverScrollbar)
                    Return
                End If

                ' The plan covers only rows that overlap the viewport at the current offset. The
                ' first row's top is the rows top plus its content offset minus the scroll offset.
                ' For example, top 80, request offset 360 and scroll 370 give 70, so that row
                ' starts partly above the rows rect.
                Dim realizationPlan As Privarex.UI.Virtualization.DRAVOLIOVirtualizationRealizationPlan =
                    _virtualization.Update(_view.VisibleRowCount, rowHeightPx, _scroll.Offset, _lastRowsRect.Height)
                If Not realizationPlan.Range.IsEmpty AndAlso realizationPlan.Requests.Count > 0 Then
                    Dim firstRequest As Privarex.UI.Virtualization.DRAVOLIOVirtualizationItemRequest = realizationPlan.Requests(0)
                    Dim lastRequest As Privarex.UI.Virtualization.DRAVOLIOVirtualizationItemRequest =
                    realizationPlan.Requests(realizationPlan.Requests.Count - 1)
                    Dim firstRowTopPx As Single = _lastRowsRect.Top + firstRequest.OffsetPx - _scroll.Offset
                    DRAVOLIODataGridRenderer.DrawRows(
                    canvas,
                    ctx,
                    _view,
                    _lastColumnLayout,
                    _lastRowsRect,
                    firstRequest.Index,
                    lastRequest.Index,
                    firstRowTopPx,
                    rowHeightPx,
                    _selectedRowIndex,
                    _selectedColumnIndex,
                    _selectionAnchorRowIndex,
                    _selectionAnchorColumnIndex,
                    _hoverRowIndex,
                    _selectionMode,
                    HasKeyboardFocus,
                    CreateEditPresentation(),
                    HasHorizontalOverflowBefore(),
                    HasHorizontalOverflowAfter(),
                    IsSelectionMotionActive(),
                    _selectionMotionFromRowIndex,
                    _selectionMotionFromColumnIndex,
                    _selectionMotionToRowIndex,
                    _selectionMotionToColumnIndex,
                    _selectionMotionProgress)
                    DRAVOLIODataGridRenderer.DrawRowSelectorRows(
                    canvas,
                    ctx,
                    _lastRowSelectorRowsRect,
                    firstRequest.Index,
                    lastRequest.Index,
                    firstRowTopPx,
                    rowHeightPx,
                    _selectedRowIndex,
                    _selectionAnchorRowIndex,
                    _hoverRowIndex,
                    _selectionMode,
                    IsSelectionMotionActive(),
                    _selectionMotionFromRowIndex,
                    _selectionMotionToRowIndex,
                    _selectionMotionProgress)
                End If
                ' Called even when the presentation row is empty, in which case the footer rect is
                ' also empty.
                DRAVOLIODataGridRenderer.DrawSummaryFooter(
                canvas,
                ctx,
                _view,
                _lastColumnLayout,
                summaryPresentationRow,
                _lastFooterRect,
                HasHorizontalOverflowBefore(),
                HasHorizontalOverflowAfter())
                DRAVOLIODataGridRenderer.DrawRowSelectorFooter(
                canvas,
                ctx,
                _lastRowSelectorFooterRect,
                summaryPresentationRow IsNot Nothing AndAlso summaryPresentationRow.HasContent)

                ' The guide runs from the header top down to the footer bottom, or to the rows
                ' bottom when there is no footer.
                Dim resizeGuideX As Single = ResolveColumnResizeGuideX()
                If resizeGuideX >= 0.0F Then
                    DRAVOLIODataGridRenderer.DrawColumnResizeGuide(
                    canvas,
                    ctx,
                    New SKRect(_lastHeaderRect.Left, _lastHeaderRect.Top, _lastRowsRect.Right, If(_lastFooterRect.IsEmpty, _lastRowsRect.Bottom, _lastFooterRect.Bottom)),
                    resizeGuideX)
                End If
                _scroll.Draw(canvas, _isOverScrollbar)
            Finally
                ExitRenderInvalidationCoalescingScope()
            End Try
        End Sub

        Private Function UpdateHorizontalViewportWithoutRenderInvalidate(contentWidthPx As Single, viewportWidthPx As Single) As Boolean
            Return _horizontalViewport.Update(contentWidthPx, viewportWidthPx)
        End Function

        ''' <summary>
        ''' When the view reports that the new stamp changed something, the cached column data, the
        ''' layout, the summary decision and the selection are all recomputed, because each may
        ''' depend on that environment.
        ''' </summary>
        Private Sub ApplyRuntimeEnvironmentStamp(ctx As DRAVOLIOThemeContext)
            If _view Is Nothing Then
                Return
            End If

            Dim stamp = Privarex.UI.RuntimeEnvironment.DRAVOLIORuntimeEnvironmentStampBuilder.FromThemeContext(ctx).Build()
            If _view.ApplyRuntimeEnvironmentStamp(stamp) Then
                _columnViewportCache.Invalidate()
                _lastColumnLayout = Nothing
                PrepareVisibleSummarySnapshotIfPractical()
                NormalizeSelectionAfterDataChange()
            End If
        End Sub

        ''' <summary>
        ''' Both layout queries go through MeasureIntrinsicSize with this control's size intent.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' The desired size comes from the visible column widths and one row per visible row. The
        ''' minimum size comes from the header and row heights only. The maximum is unbounded in
        ''' both directions.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim desiredSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveDataGridDesiredSize(
           ResolveDesiredWidthDip(),
           _headerHeightDip,
           _rowHeightDip,
           _view.VisibleRowCount)
            Dim minSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveDataGridMinimumSize(
           _headerHeightDip,
           _rowHeightDip)

            Return DRAVOLIOSizeResolver.FromMeasured(
           desiredSize,
           minSize,
           New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
           intent,
           safeContext,
           True,
           True,
           DRAVOLIOLayoutInset.Empty,
           DRAVOLIOLayoutInset.Empty,
           DRAVOLIOLayoutInset.Empty,
           False)
        End Function

        ''' <summary>
        ''' No gutter is drawn when the content is 96 px wide or less. Otherwise the gutter is 24
        ''' DIP, capped at 12% of the content width. For example, if ToPx(24, dpi) gives 30 px and
        ''' the content is 200 px wide, the gutter is min(30, 24) = 24 px.
        ''' </summary>
        Private Shared Function ResolveRowSelectorGutterWidthPx(contentRect As SKRect, dpi As Single) As Single
            If contentRect.Width <= 96.0F OrElse contentRect.Height <= 4.0F Then
                Return 0.0F
            End If

            Return Math.Min(
            Math.Max(0.0F, DataGridTokens.ToPx(24.0F, dpi)),
            Math.Max(0.0F, contentRect.Width * 0.12F))
        End Function

        ''' <summary>
        ''' The selector header matches the column header's height, and the gutter parts below match
        ''' the rows and footer bands. Each part is empty when there is no gutter or no band to
        ''' match.
        ''' </summary>
        Private Shared Function ResolveRowSelectorHeaderRect(contentRect As SKRect,
                                                         gridContentLeftPx As Single,
                                                         headerBottomPx As Single) As SKRect
            If gridContentLeftPx <= contentRect.Left OrElse
           headerBottomPx <= contentRect.Top Then
                Return SKRect.Empty
            End If

            Return New SKRect(
            contentRect.Left,
            contentRect.Top,
            gridContentLeftPx,
            headerBottomPx)
        End Function

        Private Shared Function ResolveRowSelectorRowsRect(contentRect As SKRect,
                                                       gridContentLeftPx As Single,
                                                       rowsRect As SKRect) As SKRect
            If gridContentLeftPx <= contentRect.Left OrElse
           rowsRect.IsEmpty OrElse
           rowsRect.Height <= 0.0F Then
                Return SKRect.Empty
            End If

            Return New SKRect(
            contentRect.Left,
            rowsRect.Top,
            gridContentLeftPx,
            rowsRect.Bottom)
        End Function

        Private Shared Function ResolveRowSelectorFooterRect(contentRect As SKRect,
                                                         gridContentLeftPx As Single,
                                                         footerRect As SKRect) As SKRect
            If gridContentLeftPx <= contentRect.Left OrElse
               footerRect.IsEmpty OrElse
               footerRect.Height <= 0.0F Then
                Return SKRect.Empty
            End If

            Return New SKRect(
            contentRect.Left,
            footerRect.Top,
            gridContentLeftPx,
            footerRect.Bottom)
        End Function

        ''' <summary>
        ''' Targets the larger of 30 DIP and one row, capped at 28% of the host height. The footer
        ''' is dropped when the cap falls below 30 DIP or less than one row would remain. For
        ''' example, a 300 px host with 36 px rows gives min(36, 84) = 36. A 100 px host caps at 28
        ''' px, which is below 30 DIP at scale 1, so the height is 0.
        ''' </summary>
        Private Shared Function ResolveSummaryFooterHeightPx(summaryRow As DRAVOLIODataGridSummaryRow,
                                                         scrollHostRect As SKRect,
                                                         rowHeightPx As Single,
                                                         dpi As Single) As Single
            If summaryRow Is Nothing OrElse Not summaryRow.HasContent Then
                Return 0.0F
            End If
            If scrollHostRect.Width <= 1.0F OrElse scrollHostRect.Height <= 1.0F Then
                Return 0.0F
            End If

            Dim normalizedDpi As Single = Math.Max(0.0001F, dpi)
            Dim minHeightPx As Single = Math.Max(1.0F, DataGridTokens.ToPx(30.0F, normalizedDpi))
            Dim targetHeightPx As Single = Math.Max(minHeightPx, rowHeightPx)
            Dim maxHeightPx As Single = Math.Max(0.0F, scrollHostRect.Height * 0.28F)
            Dim resolvedHeightPx As Single = Math.Min(targetHeightPx, maxHeightPx)
            If resolvedHeightPx < minHeightPx Then
                Return 0.0F
            End If
            If scrollHostRect.Height - resolvedHeightPx < Math.Max(1.0F, rowHeightPx) Then
                Return 0.0F
            End If

            Return resolvedHeightPx
        End Function

        ''' <summary>
        ''' The footer is limited to leave at least 1 px of rows, and the host shrinks from the
        ''' bottom.
        ''' </summary>
        Private Shared Function ResolveRowsScrollHostRect(scrollHostRect As SKRect, footerHeightPx As Single) As SKRect
            If scrollHostRect.Width <= 0.0F OrElse scrollHostRect.Height <= 0.0F Then
                Return SKRect.Empty
            End If
            If footerHeightPx <= 0.0F Then
                Return scrollHostRect
            End If

            Dim safeFooterHeightPx As Single = Math.Min(Math.Max(0.0F, footerHeightPx), Math.Max(0.0F, scrollHostRect.Height - 1.0F))
            Return New SKRect(
            scrollHostRect.Left,
            scrollHostRect.Top,
            scrollHostRect.Right,
            Math.Max(scrollHostRect.Top, scrollHostRect.Bottom - safeFooterHeightPx))
        End Function

        ''' <summary>
        ''' Placed below the rows content, at the host bottom, and only as wide as the rows content,
        ''' so it aligns with the columns and not with the rail.
        ''' </summary>
        Private Shared Function ResolveSummaryFooterRect(rowsContentRect As SKRect, scrollHostRect As SKRect, footerHeightPx As Single) As SKRect
            If footerHeightPx <= 0.0F Then
                Return SKRect.Empty
            End If
            If rowsContentRect.Width <= 0.0F OrElse scrollHostRect.Height <= 0.0F Then
                Return SKRect.Empty
            End If

            Dim footerTopPx As Single = Math.Max(rowsContentRect.Bottom, scrollHostRect.Bottom - footerHeightPx)
            Dim footerBottomPx As Single = scrollHostRect.Bottom
            If footerBottomPx <= footerTopPx Then
                Return SKRect.Empty
            End If

            Return New SKRect(
            rowsContentRect.Left,
            footerTopPx,
            rowsContentRect.Right,
            footerBottomPx)
        End Function

        ''' <summary>
        ''' Rects of 1 px or less count as absent, so a collapsed rail is never hit.
        ''' </summary>
        Private Function IsPointInScrollRail(ptPx As SKPoint) As Boolean
            If _lastScrollRailRect.IsEmpty Then Return False
            If _lastScrollRailRect.Width <= 1.0F OrElse _lastScrollRailRect.Height <= 1.0F Then Return False
            Return _lastScrollRailRect.Contains(ptPx.X, ptPx.Y)
        End Function

        Private Function IsPointInHeader(ptPx As SKPoint) As Boolean
            If _lastHeaderRect.IsEmpty Then Return False
            If _lastHeaderRect.Width <= 1.0F OrElse _lastHeaderRect.Height <= 1.0F Then Return False
            Return _lastHeaderRect.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Starts from 40 DIP and adds, for each visible column, the larger of its width and its
        ''' minimum. The shared metrics then turn the sum into the desired width.
        ''' </summary>
        Private Function ResolveDesiredWidthDip() As Single
            Dim width As Single = 40.0F
            For Each column In _view.Columns
                If column Is Nothing OrElse Not column.IsVisible Then
                    Continue For
                End If
                width += Math.Max(column.MinWidthDip, column.WidthDip)
            Next

            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveDataGridDesiredWidth(width)
        End Function

        ''' <summary>
        ''' Without a measure context, the size context is unbounded, with default density and scale
        ''' 1.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(
                    New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                    DRAVOLIOControlDensity.Default,
                    1.0F,
                    Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        Public Function WithSize(sizeIntent As Privarex.UI.Layout.DRAVOLIOSize) As DRAVOLIODataGrid
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Counters for scroll adapter invalidations absorbed during render passes. They cover the
        ''' current pass, the last completed pass and a running total; the probe methods read them.
        ''' </summary>
        Private _renderInvalidationCoalescingDepth As Integer
        Private _currentRenderPassCoalescedScrollInvalidateRequests As Integer
        Private _lastRenderPassCoalescedScrollInvalidateRequests As Integer
        Private _totalRenderPassCoalescedScrollInvalidateRequests As Integer

        ''' <summary>
        ''' Only the outermost entry resets the per-pass counters, so nested scopes add to the same
        ''' pass.
        ''' </summary>
        Private Sub EnterRenderInvalidationCoalescingScope()
            If _renderInvalidationCoalescingDepth = 0 Then
                _currentRenderPassCoalescedScrollInvalidateRequests = 0
                _lastRenderPassCoalescedScrollInvalidateRequests = 0
            End If
            _renderInvalidationCoalescingDepth += 1
        End Sub

        ''' <summary>
        ''' Unbalanced exits reset to depth 0 instead of going negative. The outermost exit
        ''' publishes the pass count to _lastRenderPassCoalescedScrollInvalidateRequests.
        ''' </summary>
        Private Sub ExitRenderInvalidationCoalescingScope()
            If _renderInvalidationCoalescingDepth <= 0 Then
                _renderInvalidationCoalescingDepth = 0
                _currentRenderPassCoalescedScrollInvalidateRequests = 0
                Return
            End If

            _renderInvalidationCoalescingDepth -= 1
            If _renderInvalidationCoalescingDepth = 0 Then
                _lastRenderPassCoalescedScrollInvalidateRequests = _currentRenderPassCoalescedScrollInvalidateRequests
                _currentRenderPassCoalescedScrollInvalidateRequests = 0
            End If
        End Sub

        Private ReadOnly Property IsRenderInvalidationCoalescingActive As Boolean
            Get
                Return _renderInvalidationCoalescingDepth > 0
            End Get
        End Property

        ''' <summary>
        ''' The scroll adapter calls this whenever its state changes. Inside a render scope the
        ''' request is only counted, because Render draws the scrollbar after updating it. Outside a
        ''' render scope, for example during a wheel or drag, it requests a normal redraw.
        ''' </summary>
        Private Sub RequestScrollAdapterInvalidate()
            If IsRenderInvalidationCoalescingActive Then
                _currentRenderPassCoalescedScrollInvalidateRequests += 1
                _totalRenderPassCoalescedScrollInvalidateRequests += 1
                Return
            End If

            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Throws for a missing context. Resets all counters, then runs resize passes with a host
        ''' that grows by 1 px each time and scroll passes with content that grows by 1 px each
        ''' time, each inside its own render scope. A pass counts when exactly one request was
        ''' absorbed. The last result field reports whether the scope depth failed to return to 0.
        ''' </summary>
        Friend Function CreateRenderInvalidationCoalescingProbe(
            ctx As DRAVOLIOThemeContext,
            resizePassCount As Integer,
            scrollPassCount As Integer) As DRAVOLIODataGridRenderInvalidationCoalescingProbeResult

            If ctx Is Nothing Then
                Throw New ArgumentNullException(NameOf(ctx))
            End If

            EnsureScroll(ctx)

            Dim safeResizePassCount As Integer = Math.Max(0, resizePassCount)
            Dim safeScrollPassCount As Integer = Math.Max(0, scrollPassCount)
            Dim resizePassesWithNoExternalInvalidate As Integer = 0
            Dim scrollPassesWithNoExternalInvalidate As Integer = 0
            Dim scrollMaxCoalescedPerPass As Integer = 0

            _renderInvalidationCoalescingDepth = 0
            _currentRenderPassCoalescedScrollInvalidateRequests = 0
            _lastRenderPassCoalescedScrollInvalidateRequests = 0
            _totalRenderPassCoalescedScrollInvalidateRequests = 0

            For i As Integer = 1 To safeResizePassCount
                Dim hostRect As New SKRect(0.0F, 0.0F, 320.0F + i, 180.0F + i)
                Dim contentHeight As Single = 2000.0F + i
                ProbeOneRenderPassScrollAdapterUpdate(hostRect, ctx.Dpi, contentHeight)

                scrollMaxCoalescedPerPass = Math.Max(scrollMaxCoalescedPerPass, _lastRenderPassCoalescedScrollInvalidateRequests)
                If _lastRenderPassCoalescedScrollInvalidateRequests = 1 Then
                    resizePassesWithNoExternalInvalidate += 1
                End If
            Next

            For i As Integer = 1 To safeScrollPassCount
                Dim hostRect As New SKRect(0.0F, 0.0F, 360.0F, 200.0F)
                Dim contentHeight As Single = 3000.0F + i
                ProbeOneRenderPassScrollAdapterUpdate(hostRect, ctx.Dpi, contentHeight)

                scrollMaxCoalescedPerPass = Math.Max(scrollMaxCoalescedPerPass, _lastRenderPassCoalescedScrollInvalidateRequests)
                If _lastRenderPassCoalescedScrollInvalidateRequests = 1 Then
                    scrollPassesWithNoExternalInvalidate += 1
                End If
            Next

            Return New DRAVOLIODataGridRenderInvalidationCoalescingProbeResult(
                resizePassesWithNoExternalInvalidate,
                scrollPassesWithNoExternalInvalidate,
                safeResizePassCount + safeScrollPassCount,
                _totalRenderPassCoalescedScrollInvalidateRequests,
                scrollMaxCoalescedPerPass,
                _renderInvalidationCoalescingDepth <> 0)
        End Function

        ''' <summary>
        ''' Updates the scroll adapter outside any render scope, so its request goes straight to
        ''' InvalidateVisual.
        ''' </summary>
        Friend Sub ProbeScrollAdapterInvalidateOutsideRenderPass(ctx As DRAVOLIOThemeContext)
            If ctx Is Nothing Then
                Throw New ArgumentNullException(NameOf(ctx))
            End If

            EnsureScroll(ctx)

            _scroll.Update(New SKRect(0.0F, 0.0F, 384.0F, 222.0F), ctx.Dpi, 4096.0F)
        End Sub

        Private Sub ProbeOneRenderPassScrollAdapterUpdate(hostRect As SKRect, dpi As Single, contentHeight As Single)
            EnterRenderInvalidationCoalescingScope()
            Try
                _scroll.Update(hostRect, dpi, contentHeight)
            Finally
                ExitRenderInvalidationCoalescingScope()
            End Try
        End Sub

        ''' <summary>
        ''' Created once, wired to the coalescing invalidate callback and to the UI-thread poster
        ''' used for repeat scrolling. Later calls only push the current theme context.
        ''' </summary>
        Private Sub EnsureScroll(ctx As DRAVOLIOThemeContext)
            If _scroll Is Nothing Then
                _scroll = ScrollFactory.Create(ctx, AddressOf RequestScrollAdapterInvalidate,
                                           10.0F, 36.0F,
                                           AddressOf PostScrollRepeatToUiThread)
            Else
                _scroll.UpdateThemeContext(ctx)
            End If
        End Sub

        ''' <summary>
        ''' Returns False without services, so the scroll adapter knows its repeat tick was not
        ''' scheduled.
        ''' </summary>
        Private Function PostScrollRepeatToUiThread(action As Action) As Boolean
            If action Is Nothing OrElse _runtimeServices Is Nothing Then
                Return False
            End If

            Return _runtimeServices.PostToUiThread(action, "DRAVOLIODataGrid.ScrollRepeatClock")
        End Function

        ''' <summary>
        ''' Nearest alignment scrolls only as far as needed to bring the row fully into view. Before
        ''' the first Render the viewport height is 0. The column is then brought into view too, and
        ''' a redraw is requested if that moved the horizontal viewport.
        ''' </summary>
        Private Sub EnsureSelectedVisible()
            If _scroll IsNot Nothing AndAlso _selectedRowIndex >= 0 Then
                Dim viewportHeightPx As Single = If(_lastRowsRect.IsEmpty, 0.0F, _lastRowsRect.Height)
                Dim scrollRequest As DRAVOLIOVirtualizationScrollRequest =
                    _virtualization.CreateScrollToRowRequest(
                        _selectedRowIndex,
                        _view.VisibleRowCount,
                        _lastRowHeightPx,
                        _scroll.Offset,
                        viewportHeightPx,
                        DRAVOLIOVirtualizationAlignment.Nearest)
                _scroll.ScrollToOffset(scrollRequest.TargetOffsetPx)
                If EnsureSelectedColumnVisible() Then
                    InvalidateVisual()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Applies only in Cell mode with a rendered layout. Pinned columns never scroll, so they
        ''' are skipped. The column's bounds are taken in scrollable coordinates. When the viewport
        ''' offset moves, the cached layout is rebuilt immediately so hit tests and menu anchors
        ''' match the new position. Returns True when the offset moved.
        ''' </summary>
        Private Function EnsureSelectedColumnVisible() As Boolean
            If _selectionMode <> DRAVOLIODataGridSelectionMode.Cell Then Return False
            If _selectedColumnIndex < 0 OrElse _lastColumnLayout Is Nothing Then Return False
            If _selectedColumnIndex >= _lastColumnLayout.ColumnRects.Count OrElse _lastRowsRect.IsEmpty Then Return False
            If _lastColumnLayout.IsPinnedColumn(_selectedColumnIndex) Then Return False

            Dim targetLeftPx As Single = 0.0F
            Dim targetRightPx As Single = 0.0F
            If Not _lastColumnLayout.TryGetScrollableLogicalBounds(_selectedColumnIndex, targetLeftPx, targetRightPx) Then
                Return False
            End If

            Dim viewportChanged As Boolean = _horizontalViewport.EnsureVisible(targetLeftPx, targetRightPx)
            If viewportChanged Then
                RefreshLastColumnLayoutForCurrentViewport()
            End If
            Return viewportChanged
        End Function

        ''' <summary>
        ''' Rebuilds the layout outside Render, reusing the last viewport rect, DPI and pinned count
        ''' with the current horizontal offset.
        ''' </summary>
        Private Sub RefreshLastColumnLayoutForCurrentViewport()
            If _lastColumnLayout Is Nothing OrElse _lastColumnLayout.ViewportRectPx.IsEmpty Then
                Return
            End If

            _lastColumnLayout = _columnViewportCache.ResolveLayout(
                _view.Columns,
                _lastColumnLayout.ViewportRectPx,
                _lastDpi,
                _horizontalViewport.OffsetPx,
                _lastColumnLayout.PinnedLeadingColumnCount)
        End Sub

        ''' <summary>
        ''' The half-pixel tolerance keeps rounding noise from drawing the overflow cue at the very
        ''' start.
        ''' </summary>
        Private Function HasHorizontalOverflowBefore() As Boolean
            Return _horizontalViewport IsNot Nothing AndAlso _horizontalViewport.OffsetPx > 0.5F
        End Function

        ''' <summary>
        ''' True while more than half a pixel of scrollable content remains to the right of the
        ''' viewport.
        ''' </summary>
        Private Function HasHorizontalOverflowAfter() As Boolean
            Return _horizontalViewport IsNot Nothing AndAlso
               _horizontalViewport.OffsetPx < _horizontalViewport.MaxOffsetPx - 0.5F
        End Function

        ''' <summary>
        ''' Reports the same width and height that the intrinsic size is built from, independent of
        ''' the offered viewport.
        ''' </summary>
        Friend Function GetDesiredScrollContentSize(context As DRAVOLIOSizeContext,
                                            viewportSize As SKSize) As SKSize Implements Layout.IMASScrollContentSizeContract.GetDesiredScrollContentSize
            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveDataGridScrollContentSize(
            ResolveDesiredWidthDip(),
            _headerHeightDip,
            _rowHeightDip,
            _view.VisibleRowCount)
        End Function

        ''' <summary>
        ''' Returns the grid for chaining; the selected row object keeps its selection after
        ''' reordering.
        ''' </summary>
        Public Function SortByColumn(columnKey As String, direction As DRAVOLIODataGridSortDirection) As DRAVOLIODataGrid
            RunWithPreservedSelection(Sub() _view.SortByColumn(columnKey, direction))
            NormalizeSelectionAfterDataChange()
            Return Me
        End Function

        Public Function ClearSort() As DRAVOLIODataGrid
            RunWithPreservedSelection(Sub() _view.ClearSort())
            InvalidateVisual()
            Return Me
        End Function

        Private Sub ApplyColumnMenuSort(columnKey As String, direction As DRAVOLIODataGridSortDirection)
            RunWithPreservedSelection(Sub() _view.SortByColumn(columnKey, direction))
            NormalizeSelectionAfterDataChange()
            InvalidateVisual()
        End Sub

        Private Sub ApplyColumnMenuClearSort()
            RunWithPreservedSelection(Sub() _view.ClearSort())
            NormalizeSelectionAfterDataChange()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Clicking a header cycles through sort states: another column or no sort gives Ascending,
        ''' Ascending gives Descending, and Descending clears the sort. Keys are compared ignoring
        ''' case, and columns without CanSort are ignored.
        ''' </summary>
        Private Sub ToggleColumnSort(columnIndex As Integer)
            If columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then Return
            Dim column As DRAVOLIODataGridColumn = _view.Columns(columnIndex)
            If column Is Nothing OrElse Not column.CanSort Then Return

            Dim desiredDirection As DRAVOLIODataGridSortDirection = DRAVOLIODataGridSortDirection.Ascending
            If String.Equals(_view.SortColumnKey, column.Key, StringComparison.OrdinalIgnoreCase) Then
                If _view.SortDirection = DRAVOLIODataGridSortDirection.Ascending Then
                    desiredDirection = DRAVOLIODataGridSortDirection.Descending
                ElseIf _view.SortDirection = DRAVOLIODataGridSortDirection.Descending Then
                    ClearSort()
                    Return
                End If
            End If

            SortByColumn(column.Key, desiredDirection)
        End Sub

        ''' <summary>
        ''' The grid always takes keyboard focus, which navigation, editing and the menu keys rely
        ''' on.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Priority is an active column resize, then a drag selection, then the scrollbar, then
        ''' header hover, then row hover. Each change of hover state is checked on its own, and a
        ''' single redraw is requested only if anything changed.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext, ptPx As SKPoint)
            Privarex.UI.Performance.DRAVOLIOPerformanceSystem.RecordConsumerInput(
                Privarex.UI.Performance.DRAVOLIOPerformanceConsumerKind.DataGrid,
                "DRAVOLIODataGrid.OnMouseMove")
            If _scroll Is Nothing Then Return

            If _resizingColumnIndex >= 0 Then
                UpdateColumnResize(ctx, ptPx)
                Return
            End If

            If _isPointerRangeSelecting OrElse _isPointerRowRangeSelecting Then
                UpdatePointerRangeSelectionFromPoint(ptPx)
                Return
            End If

            Dim changed As Boolean = False
            Dim isRailPoint As Boolean = IsPointInScrollRail(ptPx)
            ' When the scroll adapter claims the point or the point is in the rail, all grid hover
            ' is cleared so only the scrollbar shows as hot.
            If _scroll.MouseMove(ptPx) OrElse isRailPoint Then
                If Not _isOverScrollbar Then
                    _isOverScrollbar = True
                    changed = True
                End If
                If _hoverRowIndex <> -1 Then
                    _hoverRowIndex = -1
                    changed = True
                End If
                If _hoverHeaderColumnIndex <> -1 Then
                    _hoverHeaderColumnIndex = -1
                    changed = True
                End If
                If _hoverResizeColumnIndex <> -1 Then
                    _hoverResizeColumnIndex = -1
                    UpdateColumnResizeCursor()
                    changed = True
                End If
            Else
                If _isOverScrollbar Then
                    _isOverScrollbar = False
                    changed = True
                End If

                If IsPointInHeader(ptPx) Then
                    Dim headerHoverIndex As Integer = HitTestColumn(ptPx)
                    Dim resizeHoverIndex As Integer = HitTestColumnResizeEdge(ptPx.X)
                    If _hoverHeaderColumnIndex <> headerHoverIndex Then
                        _hoverHeaderColumnIndex = headerHoverIndex
                        changed = True
                    End If
                    If _hoverResizeColumnIndex <> resizeHoverIndex Then
                        _hoverResizeColumnIndex = resizeHoverIndex
                        UpdateColumnResizeCursor()
                        changed = True
                    End If
                    If _hoverRowIndex <> -1 Then
                        _hoverRowIndex = -1
                        changed = True
                    End If
                Else
                    If _hoverHeaderColumnIndex <> -1 Then
                        _hoverHeaderColumnIndex = -1
                        changed = True
                    End If
                    If _hoverResizeColumnIndex <> -1 Then
                        _hoverResizeColumnIndex = -1
                        UpdateColumnResizeCursor()
                        changed = True
                    End If
                    Dim newRowHoverIndex As Integer = HitTestRowFromAnyRowSurface(ptPx)
                    If _hoverRowIndex <> newRowHoverIndex Then
                        _hoverRowIndex = newRowHoverIndex
                        changed = True
                    End If
                End If
            End If

            If changed Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Button values &amp;H100000 and &amp;H200000 equal Windows Forms MouseButtons.Left and
        ''' MouseButtons.Right. A right press only opens the header menu. A left press first commits
        ''' any edit in another cell; if the commit fails, the click is consumed so the edit stays
        ''' open. It then checks the resize edges, then the header sort, the scroll rail, the
        ''' selector corner, the selector rows and finally the cells.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                                  ptPx As SKPoint,
                                                  button As Integer) As Boolean
            Privarex.UI.Performance.DRAVOLIOPerformanceSystem.RecordConsumerInput(
                Privarex.UI.Performance.DRAVOLIOPerformanceConsumerKind.DataGrid,
                "DRAVOLIODataGrid.OnMouseDown")
            If Not Enabled OrElse _scroll Is Nothing Then Return False
            If button = &H200000 Then
                RequestFocus()
                If ShowColumnMenuFromPointer(ctx, ptPx) Then
                    Return True
                End If
                Return False
            End If
            If button <> &H100000 Then Return False

            RequestFocus()

            Dim rowHit As Integer = HitTestRow(ptPx)
            Dim columnHit As Integer = HitTestColumn(ptPx)
            If IsCellEditActive() AndAlso Not IsCellEditActive(rowHit, columnHit) Then
                If Not CommitActiveCellEdit() Then Return True
            End If

            ' Resize edges are tested before the column body, because the grab band overlaps the
            ' column's own header area.
            If Not _lastHeaderRect.IsEmpty AndAlso _lastHeaderRect.Contains(ptPx.X, ptPx.Y) Then
                Dim resizeIndex As Integer = HitTestColumnResizeEdge(ptPx.X)
                If resizeIndex >= 0 Then
                    ' A double click on an edge auto-fits that column, or every resizable column
                    ' when Ctrl is held, instead of starting a drag.
                    If _headerResizeDoubleClick.IsDoubleClick(resizeIndex, ptPx) Then
                        If HasControlModifier() Then
                            If AutoFitAllResizableColumns(ctx) Then
                                InvalidateVisual()
                            End If
                        ElseIf AutoFitColumn(resizeIndex, ctx) Then
                            InvalidateVisual()
                        End If
                        Return True
                    End If

                    BeginColumnResize(resizeIndex, ptPx.X)
                    InvalidateVisual()
                    Return True
                End If

                Dim headerHit As Integer = HitTestColumn(ptPx)
                If headerHit >= 0 Then
                    ToggleColumnSort(headerHit)
                    Return True
                End If
            End If

            ' The scroll adapter is given the rendered row height and a factor of 0.88 for the
            ' press; the rail check keeps rail presses from falling through to row selection.
            If IsPointInScrollRail(ptPx) AndAlso
           _scroll.MouseDown(ptPx, ResolveRenderedRowHeightPx(ctx), 0.88F) Then
                _isOverScrollbar = True
                InvalidateVisual()
                Return True
            End If

            If IsPointInRowSelectorHeader(ptPx) Then
                SelectAllVisible()
                Return True
            End If

            Dim rowSelectorHit As Integer = HitTestRowSelector(ptPx)
            If rowSelectorHit >= 0 Then
                SetSelectedRowRange(rowSelectorHit, True, HasShiftModifier())
                BeginPointerRowRangeSelection(rowSelectorHit)
                Return True
            End If

            ' Row mode ignores the hit column. Shift extends from the existing anchor. A second
            ' click on the same cell within the double-click window begins editing it.
            Dim activeRowIndex As Integer = rowHit
            Dim activeColumnIndex As Integer = columnHit
            If activeRowIndex >= 0 Then
                If _selectionMode = DRAVOLIODataGridSelectionMode.Row Then
                    activeColumnIndex = -1
                End If

                Dim extendRange As Boolean = HasShiftModifier()
                SetSelectedCell(
                activeRowIndex,
                activeColumnIndex,
                True,
                extendRange)
                BeginPointerRangeSelection(activeRowIndex, activeColumnIndex)

                If _selectionMode = DRAVOLIODataGridSelectionMode.Cell AndAlso activeColumnIndex >= 0 Then
                    Dim clickedCellKey As String = CreateCellDoubleClickKey(activeRowIndex, activeColumnIndex)
                    If _cellEditDoubleClick.IsDoubleClick(clickedCellKey, ptPx) Then
                        BeginCellEdit(activeRowIndex, activeColumnIndex)
                    End If
                End If
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Handles only the left button. A resize ends first, then a drag selection, and only then
        ''' is the release passed to the scroll adapter.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                                ptPx As SKPoint,
                                                button As Integer) As Boolean
            If button <> &H100000 Then Return False

            If _resizingColumnIndex >= 0 AndAlso EndColumnResize(ptPx) Then
                InvalidateVisual()
                Return True
            End If

            If EndPointerRangeSelection() Then
                Return True
            End If

            If _scroll Is Nothing Then Return False
            Dim changed As Boolean = _scroll.MouseUp()
            If changed Then InvalidateVisual()
            Return changed
        End Function

        ''' <summary>
        ''' Wants the wheel whenever the vertical scroll adapter exists, or when columns overflow
        ''' horizontally.
        ''' </summary>
        Friend Overrides Function WantsPointerWheel(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                                     ptPx As SKPoint) As Boolean
            If Not Enabled OrElse ctx Is Nothing Then
                Return False
            End If

            If _scroll IsNot Nothing Then
                Return True
            End If

            Return _horizontalViewport IsNot Nothing AndAlso _horizontalViewport.HasOverflow
        End Function

        ''' <summary>
        ''' Shift with horizontal overflow scrolls columns by 48 DIP per event, whatever the size of
        ''' the delta. A positive delta moves left. Otherwise the scroll adapter decides, based on
        ''' the rendered row height.
        ''' </summary>
        Friend Overrides Function CanHandlePointerWheel(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                                         delta As Integer,
                                                         ptPx As SKPoint) As Boolean
            If Not WantsPointerWheel(ctx, ptPx) OrElse delta = 0 Then Return False
            If HasShiftModifier() AndAlso _horizontalViewport IsNot Nothing AndAlso _horizontalViewport.HasOverflow Then
                Dim shiftDeltaPx As Single = If(delta > 0, -1.0F, 1.0F) * DataGridTokens.ToPx(48.0F, SafeDpi(ctx))
                Return _horizontalViewport.CanScrollBy(shiftDeltaPx)
            End If

            If _scroll Is Nothing Then
                Return False
            End If

            Return _scroll.CanMouseWheel(delta, ResolveRenderedRowHeightPx(ctx))
        End Function

        ''' <summary>
        ''' Uses the same Shift rule as CanHandlePointerWheel, so the two agree on which axis a
        ''' wheel event moves.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                              delta As Integer,
                                              ptPx As SKPoint)
            Privarex.UI.Performance.DRAVOLIOPerformanceSystem.RecordConsumerInput(
                Privarex.UI.Performance.DRAVOLIOPerformanceConsumerKind.DataGrid,
                "DRAVOLIODataGrid.OnMouseWheel")
            If _scroll Is Nothing Then Return
            If HasShiftModifier() AndAlso _horizontalViewport IsNot Nothing AndAlso _horizontalViewport.HasOverflow Then
                Dim shiftDirection As Single = If(delta > 0, -1.0F, 1.0F)
                If _horizontalViewport.ScrollBy(shiftDirection * DataGridTokens.ToPx(48.0F, SafeDpi(ctx))) Then
                    InvalidateVisual()
                End If
                Return
            End If

            If _scroll.MouseWheel(delta, ResolveRenderedRowHeightPx(ctx)) Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' During a column resize, the drag state and cursor are kept so the drag can continue when
        ''' the pointer returns. Otherwise every hover state is cleared and the normal cursor is
        ''' restored.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext)
            If _scroll IsNot Nothing Then
                _scroll.MouseLeave()
            End If

            Dim changed As Boolean = False
            If _resizingColumnIndex >= 0 Then
                UpdateColumnResizeCursor()
                Return
            End If
            If _hoverRowIndex <> -1 OrElse _hoverHeaderColumnIndex <> -1 OrElse _hoverResizeColumnIndex <> -1 OrElse _isOverScrollbar Then
                _hoverRowIndex = -1
                _hoverHeaderColumnIndex = -1
                _hoverResizeColumnIndex = -1
                _isOverScrollbar = False
                ResetColumnResizeCursor()
                changed = True
            End If

            If changed Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' A cancelled resize also stops any drag selection and returns early. Otherwise the drag
        ''' selection and scroll interaction end as if released, and scrollbar hover and the cursor
        ''' are reset.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext)
            If CancelColumnResize() Then
                CancelPointerRangeSelection()
                InvalidateVisual()
                Return
            End If

            CancelPointerRangeSelection()
            If _scroll IsNot Nothing Then
                _scroll.MouseUp()
            End If
            _isOverScrollbar = False
            ResetColumnResizeCursor()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Losing focus abandons a resize or drag selection so no button-up is waited for, and
        ''' resets the cursor.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext)
            If CancelColumnResize() Then
                CancelPointerRangeSelection()
                InvalidateVisual()
                Return
            End If

            CancelPointerRangeSelection()
            ResetColumnResizeCursor()
        End Sub

        ''' <summary>
        ''' Escape first cancels a column resize. An active edit then receives every key. Next come
        ''' the menu keys (Escape to close, Apps or Shift+F10 to open), and only then navigation. In
        ''' Row mode Left and Right are consumed but do nothing. Shift extends the range, and Ctrl
        ''' jumps to the edges. Ctrl+C copies the selection as TSV, with headers when Shift is also
        ''' held.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            If keyCode = Keys.Escape AndAlso _resizingColumnIndex >= 0 Then
                If CancelColumnResize() Then
                    InvalidateVisual()
                    Return True
                End If
            End If

            Dim shiftSelection As Boolean = HasShiftModifier()
            Dim controlSelection As Boolean = HasControlModifier()
            If IsCellEditActive() Then
                Return HandleActiveEditKeyDown(keyCode, controlSelection, shiftSelection)
            End If
            If keyCode = Keys.Escape AndAlso IsColumnMenuOpen() Then
                CloseColumnMenu()
                Return True
            End If
            If keyCode = Keys.Apps OrElse (keyCode = Keys.F10 AndAlso shiftSelection) Then
                If ShowColumnMenuFromKeyboard(ctx) Then
                    Return True
                End If
            End If

            ' None mode and empty views leave every key unhandled.
            If _selectionMode = DRAVOLIODataGridSelectionMode.None Then Return False
            If _view.VisibleRowCount = 0 Then Return False

            Select Case keyCode
                Case Keys.Up
                    MoveSelection(
                    If(controlSelection, -_view.VisibleRowCount, -1),
                    0,
                    shiftSelection)
                    Return True
                Case Keys.Down
                    MoveSelection(
                    If(controlSelection, _view.VisibleRowCount, 1),
                    0,
                    shiftSelection)
                    Return True
                Case Keys.Left
                    If _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                        MoveSelection(
                        0,
                        If(controlSelection, -_view.Columns.Count, -1),
                        shiftSelection)
                    End If
                    Return True
                Case Keys.Right
                    If _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                        MoveSelection(
                        0,
                        If(controlSelection, _view.Columns.Count, 1),
                        shiftSelection)
                    End If
                    Return True
                Case Keys.PageUp
                    MoveSelection(
                    -ResolveKeyboardPageRowStep(),
                    0,
                    shiftSelection)
                    Return True
                Case Keys.PageDown
                    MoveSelection(
                    ResolveKeyboardPageRowStep(),
                    0,
                    shiftSelection)
                    Return True
                ' Ctrl+Home goes to the first row and first visible column. Plain Home stays in
                ' the current row in Cell mode, but goes to row 0 in Row mode.
                Case Keys.Home
                    If controlSelection Then
                        SetSelectedCell(
                        0,
                        If(_selectionMode = DRAVOLIODataGridSelectionMode.Cell, GetFirstVisibleColumnIndex(), -1),
                        True,
                        shiftSelection)
                    ElseIf _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                        SetSelectedCell(ResolveActiveRowIndex(), GetFirstVisibleColumnIndex(), True, shiftSelection)
                    Else
                        SetSelectedCell(0, -1, True, shiftSelection)
                    End If
                    Return True
                ' Mirrors Home: Ctrl+End goes to the last row and last visible column, and plain
                ' End goes to the last column of the current row in Cell mode or to the last row
                ' in Row mode.
                Case Keys.End
                    If controlSelection Then
                        SetSelectedCell(
                        _view.VisibleRowCount - 1,
                        If(_selectionMode = DRAVOLIODataGridSelectionMode.Cell, GetLastVisibleColumnIndex(), -1),
                        True,
                        shiftSelection)
                    ElseIf _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                        SetSelectedCell(ResolveActiveRowIndex(), GetLastVisibleColumnIndex(), True, shiftSelection)
                    Else
                        SetSelectedCell(_view.VisibleRowCount - 1, -1, True, shiftSelection)
                    End If
                    Return True
                Case Keys.A
                    If controlSelection Then
                        SelectAllVisible()
                        Return True
                    End If
                Case Keys.Enter
                    If _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                        Return BeginCellEdit(_selectedRowIndex, _selectedColumnIndex)
                    End If
                Case Keys.F2
                    If _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                        Return BeginCellEdit(_selectedRowIndex, _selectedColumnIndex)
                    End If
                Case Keys.Apps
                    If ShowColumnMenuFromKeyboard(ctx) Then
                        Return True
                    End If
                Case Keys.F10
                    If shiftSelection AndAlso ShowColumnMenuFromKeyboard(ctx) Then
                        Return True
                    End If
                ' Without an open menu, Escape is consumed even though no edit is active at this
                ' point.
                Case Keys.Escape
                    If IsColumnMenuOpen() Then
                        CloseColumnMenu()
                        Return True
                    End If
                    CancelCellEdit()
                    Return True
                Case Keys.C
                    If controlSelection Then
                        Dim profile As DRAVOLIODataGridClipboardProfile = If(
                        shiftSelection,
                        DRAVOLIODataGridClipboardProfile.FormattedTsvWithHeaders,
                        DRAVOLIODataGridClipboardProfile.FormattedTsv)
                        Dim clipboardText As String = CreateClipboardText(profile)
                        If clipboardText.Length > 0 Then
                            Clipboard.SetText(clipboardText)
                        End If
                        Return True
                    End If
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Text input reaches the edit session only. While editing, it is reported handled even if
        ''' the session rejected it, so typed characters never reach another handler.
        ''' </summary>
        Protected Overrides Function OnTextInput(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext, text As String) As Boolean
            If Not IsCellEditActive() Then Return False
            If _editSession.InsertText(text) Then
                InvalidateVisual()
                Return True
            End If
            Return True
        End Function

        ''' <summary>
        ''' Starts a cell drag only when the pressed cell is valid for the mode, and ends any
        ''' row-selector drag.
        ''' </summary>
        Private Sub BeginPointerRangeSelection(rowIndex As Integer, columnIndex As Integer)
            If _selectionMode = DRAVOLIODataGridSelectionMode.None Then Return
            If NormalizeRowIndex(rowIndex) < 0 Then Return
            If _selectionMode = DRAVOLIODataGridSelectionMode.Cell AndAlso NormalizeColumnIndex(columnIndex) < 0 Then Return

            _isPointerRangeSelecting = True
            _isPointerRowRangeSelecting = False
        End Sub

        ''' <summary>
        ''' Starts a row drag from the gutter and ends any cell drag, so only one drag kind is
        ''' active.
        ''' </summary>
        Private Sub BeginPointerRowRangeSelection(rowIndex As Integer)
            If _selectionMode = DRAVOLIODataGridSelectionMode.None Then Return
            If NormalizeRowIndex(rowIndex) < 0 Then Return

            _isPointerRangeSelecting = False
            _isPointerRowRangeSelecting = True
        End Sub

        ''' <summary>
        ''' Returns whether a drag was in progress, so OnMouseUp can consume the release.
        ''' </summary>
        Private Function EndPointerRangeSelection() As Boolean
            If Not _isPointerRangeSelecting AndAlso Not _isPointerRowRangeSelecting Then Return False
            _isPointerRangeSelecting = False
            _isPointerRowRangeSelecting = False
            Return True
        End Function

        Private Sub CancelPointerRangeSelection()
            _isPointerRangeSelecting = False
            _isPointerRowRangeSelecting = False
        End Sub

        ''' <summary>
        ''' Row drags extend whole rows from the anchor. Cell drags extend to the cell under the
        ''' pointer, or to the column at the edge the pointer has crossed. A pointer outside any
        ''' resolvable row leaves the selection unchanged.
        ''' </summary>
        Private Sub UpdatePointerRangeSelectionFromPoint(ptPx As SKPoint)
            If _selectionMode = DRAVOLIODataGridSelectionMode.None Then
                CancelPointerRangeSelection()
                Return
            End If

            Dim rowIndex As Integer = ResolvePointerRangeRowIndex(ptPx)
            If rowIndex < 0 Then
                Return
            End If

            If _isPointerRowRangeSelecting Then
                SetSelectedRowRange(rowIndex, True, True)
                Return
            End If

            Dim columnIndex As Integer = -1
            If _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                columnIndex = ResolvePointerRangeColumnIndex(ptPx)
                If columnIndex < 0 Then
                    Return
                End If
            End If

            SetSelectedCell(rowIndex, columnIndex, True, True)
        End Sub

        ''' <summary>
        ''' A pointer above or below the rows, but horizontally over the rows or the gutter, scrolls
        ''' by one row for each move event and then selects the row now at that edge. This gives
        ''' auto-scroll while dragging. Points beside the grid resolve to -1.
        ''' </summary>
        Private Function ResolvePointerRangeRowIndex(ptPx As SKPoint) As Integer
            Dim hitRowIndex As Integer = HitTestRowFromAnyRowSurface(ptPx)
            If hitRowIndex >= 0 Then
                Return hitRowIndex
            End If

            If _scroll Is Nothing OrElse _lastRowsRect.IsEmpty OrElse _view.VisibleRowCount <= 0 Then
                Return -1
            End If

            If Not IsPointerWithinRangeSelectionHorizontalSurface(ptPx.X) Then
                Return -1
            End If

            Dim rowHeight As Single = Math.Max(1.0F, _lastRowHeightPx)
            If ptPx.Y < _lastRowsRect.Top Then
                _scroll.ScrollToOffset(Math.Max(0.0F, _scroll.Offset - rowHeight))
            ElseIf ptPx.Y > _lastRowsRect.Bottom Then
                _scroll.ScrollToOffset(_scroll.Offset + rowHeight)
            End If

            Dim clampedY As Single = Math.Max(_lastRowsRect.Top, Math.Min(_lastRowsRect.Bottom - 1.0F, ptPx.Y))
            Dim contentY As Single = (clampedY - _lastRowsRect.Top) + _scroll.Offset
            Dim rowIndex As Integer = _virtualization.ResolveRowIndexAtOffset(_view.VisibleRowCount, rowHeight, contentY)
            Return NormalizeRowIndex(rowIndex)
        End Function

        Private Function IsPointerWithinRangeSelectionHorizontalSurface(xPx As Single) As Boolean
            If Not _lastRowsRect.IsEmpty AndAlso xPx >= _lastRowsRect.Left AndAlso xPx <= _lastRowsRect.Right Then
                Return True
            End If

            If Not _lastRowSelectorRowsRect.IsEmpty AndAlso xPx >= _lastRowSelectorRowsRect.Left AndAlso xPx <= _lastRowSelectorRowsRect.Right Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' When the pointer is off every column, it uses the leading visible column if it is at or
        ''' left of the rows area, otherwise the trailing one, and finally the current selected
        ''' column.
        ''' </summary>
        Private Function ResolvePointerRangeColumnIndex(ptPx As SKPoint) As Integer
            Dim hitColumnIndex As Integer = HitTestColumn(ptPx)
            If hitColumnIndex >= 0 Then
                Return hitColumnIndex
            End If

            If _lastColumnLayout Is Nothing OrElse _lastRowsRect.IsEmpty Then
                Return -1
            End If

            Dim edgeColumnIndex As Integer = ResolveVisibleEdgeColumn(ptPx.X <= _lastRowsRect.Left)
            If edgeColumnIndex >= 0 Then
                Return edgeColumnIndex
            End If

            Return NormalizeColumnIndex(_selectedColumnIndex)
        End Function

        ''' <summary>
        ''' Among realized visible columns, picks the one whose clipped rect reaches furthest toward
        ''' the requested edge, so a drag past the edge selects the column actually on screen there.
        ''' </summary>
        Private Function ResolveVisibleEdgeColumn(useLeadingEdge As Boolean) As Integer
            If _lastColumnLayout Is Nothing Then
                Return -1
            End If

            Dim bestColumnIndex As Integer = -1
            Dim bestEdgeX As Single = If(useLeadingEdge, Single.MaxValue, Single.MinValue)
            Dim reference As SKRect = If(_lastRowsRect.IsEmpty, _lastColumnLayout.ViewportRectPx, _lastRowsRect)
            For Each columnIndex As Integer In _lastColumnLayout.RealizedColumnIndexes
                If NormalizeColumnIndex(columnIndex) < 0 OrElse columnIndex >= _lastColumnLayout.ColumnRects.Count Then
                    Continue For
                End If

                Dim rawRect As SKRect = _lastColumnLayout.ColumnRects(columnIndex)
                rawRect.Top = reference.Top
                rawRect.Bottom = reference.Bottom
                Dim visibleRect As SKRect = _lastColumnLayout.ResolveViewportClippedRect(columnIndex, rawRect, reference)
                If visibleRect.Width <= 0.0F Then
                    Continue For
                End If

                If useLeadingEdge Then
                    If visibleRect.Left < bestEdgeX Then
                        bestEdgeX = visibleRect.Left
                        bestColumnIndex = columnIndex
                    End If
                ElseIf visibleRect.Right > bestEdgeX Then
                    bestEdgeX = visibleRect.Right
                    bestColumnIndex = columnIndex
                End If
            Next

            Return NormalizeColumnIndex(bestColumnIndex)
        End Function

        ''' <summary>
        ''' Prefers the height from the last render. Before any render, it uses the DIP height times
        ''' the DPI.
        ''' </summary>
        Private Function ResolveRenderedRowHeightPx(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext) As Single
            If _lastRowHeightPx > 0.0F Then
                Return Math.Max(1.0F, _lastRowHeightPx)
            End If
            Return Math.Max(1.0F, _rowHeightDip * SafeDpi(ctx))
        End Function

        ''' <summary>
        ''' Reads the live keyboard state when called, not the state at the time the input event was
        ''' raised.
        ''' </summary>
        Private Shared Function HasShiftModifier() As Boolean
            Return (Control.ModifierKeys And Keys.Shift) = Keys.Shift
        End Function

        Private Shared Function HasControlModifier() As Boolean
            Return (Control.ModifierKeys And Keys.Control) = Keys.Control
        End Function

    End Class

End Namespace
