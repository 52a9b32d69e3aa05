' A SkiaSharp-drawn pivot table. Rows and columns are ordered lists with key lookups and
' key-to-index maps, and nonzero cell values live in one dictionary keyed by a combined row/column
' key. Mutators update these collections, bump a summary revision and request layout and redraw;
' row, column and grand totals are recomputed lazily by EnsureSummaryCache when read. Render draws
' a header, a grid window starting at _topRowIndex and _leftColumnIndex whose size comes from the
' available space, and a footer, and records each drawn value cell for hit testing. Pointer, wheel
' and keyboard input lead to SetSelection, which scrolls the cell into view, animates a highlight
' from the old cell and raises SelectedCellChanged.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports SkiaSharp

Namespace Components
''' <summary>
''' Arabic/RTL-first, performance-friendly pivot table designed specifically
''' for Privarex instead of a large virtualized generic grid with many behaviors.
'''
''' The table keeps numeric aggregation in a flat dictionary and renders a
''' bounded, virtualized matrix viewport at the canvas layer. It is intentionally
''' focused on reporting workflows: a compact stage header, a sticky-looking row
''' label column, themed value columns, a strong total column/header accent, and a readable
''' grand total footer.
'''
''' Public API highlights:
''' - Add and populate columns/rows with decimal values.
''' - Read cell/row/column totals and a grand total.
''' - Keyboard navigation with RTL-aware horizontal selection ordering.
''' - Optional header and footer summary text.
''' - Bounded viewport rendering with virtualized scrolling.
''' - Optional source-backed DRAVOLIOItemsSource projection with collision-safe keys,
'''   aggregation, drill-down, snapshot/export, and cache invalidation.
''' </summary>
Partial Public NotInheritable Class DRAVOLIOPivotTable
    Inherits Privarex.UI.Controls.DRAVOLIOControlBase
    Implements Composition.IMASLayoutParticipant
    Implements Layout.IMASIntrinsicSizeContract

    ''' <summary>
    ''' Key is fixed at creation and used by every lookup; Header is display text only.
    ''' </summary>
    Private NotInheritable Class PivotColumnState
        Friend Sub New(key As String, header As String)
            Me.Key = key
            Me.Header = header
        End Sub

        Friend ReadOnly Property Key As String

        Friend Property Header As String
    End Class

    ''' <summary>
    ''' Key is fixed at creation and used by every lookup; Label is display text only.
    ''' </summary>
    Private NotInheritable Class PivotRowState
        Friend Sub New(key As String, label As String)
            Me.Key = key
            Me.Label = label
        End Sub

        Friend ReadOnly Property Key As String

        Friend Property Label As String
    End Class

    ''' <summary>
    ''' One drawn value cell and its pixel rectangle; the list is rebuilt on each render, so hit
    ''' tests match the last frame.
    ''' </summary>
    Private NotInheritable Class PivotCellHit
        Friend Sub New(rowKey As String, columnKey As String, rect As SKRect)
            Me.RowKey = rowKey
            Me.ColumnKey = columnKey
            Me.Rect = rect
        End Sub

        Friend ReadOnly Property RowKey As String

        Friend ReadOnly Property ColumnKey As String

        Friend ReadOnly Property Rect As SKRect
    End Class

    ''' <summary>
    ''' Running aggregate for one cell during source projection; values are folded in one at a time,
    ''' and the requested kind is chosen at the end.
    ''' </summary>
    Private NotInheritable Class PivotAggregateBucket
        Friend Count As Integer
        Friend Sum As Decimal
        Friend Minimum As Decimal
        Friend Maximum As Decimal
        Friend HasValue As Boolean

        ''' <summary>
        ''' The first value seeds both Minimum and Maximum, so a bucket holding only negative values
        ''' does not report 0 as its maximum.
        ''' </summary>
        Friend Sub Add(value As Decimal)
            Count += 1
            Sum += value
            If Not HasValue Then
                Minimum = value
                Maximum = value
                HasValue = True
            Else
                If value < Minimum Then Minimum = value
                If value > Maximum Then Maximum = value
            End If
        End Sub

        ''' <summary>
        ''' Sum is also the result for any kind not listed. Example: values 3, 7 and 2 give Count 3,
        ''' Average 4, Minimum 2, Maximum 7 and Sum 12.
        ''' </summary>
        Friend Function Resolve(kind As Privarex.UI.DataBinding.DRAVOLIOPivotAggregateKind) As Decimal
            Select Case kind
                Case Privarex.UI.DataBinding.DRAVOLIOPivotAggregateKind.Count
                    Return CDec(Count)
                Case Privarex.UI.DataBinding.DRAVOLIOPivotAggregateKind.Average
                    ' An empty bucket averages to 0 instead of dividing by zero.
                    If Count <= 0 Then Return 0D Else Return Sum / CDec(Count)
                Case Privarex.UI.DataBinding.DRAVOLIOPivotAggregateKind.Minimum
                    If Not HasValue Then Return 0D Else Return Minimum
                Case Privarex.UI.DataBinding.DRAVOLIOPivotAggregateKind.Maximum
                    If Not HasValue Then Return 0D Else Return Maximum
                Case Else
                    Return Sum
            End Select
        End Function
    End Class

    Private ReadOnly _primitives As New Rendering.DRAVOLIOVisualPrimitivesPainter()
    Private ReadOnly _columns As New List(Of PivotColumnState)()
    Private ReadOnly _rows As New List(Of PivotRowState)()
    ''' <summary>
    ''' _rows, _rowLookup and _rowIndexByKey, and their column counterparts, must change together,
    ''' because rendering indexes the lists by position while selection works through keys.
    ''' </summary>
    Private ReadOnly _rowLookup As New Dictionary(Of String, PivotRowState)(StringComparer.Ordinal)
    Private ReadOnly _columnLookup As New Dictionary(Of String, PivotColumnState)(StringComparer.Ordinal)
    Private ReadOnly _rowIndexByKey As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
    Private ReadOnly _columnIndexByKey As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
    ''' <summary>
    ''' Holds only nonzero values; a missing key reads as 0.
    ''' </summary>
    Private ReadOnly _values As New Dictionary(Of String, Decimal)(StringComparer.Ordinal)
    ''' <summary>
    ''' Cached totals, valid only while _summaryCacheRevision equals _summaryRevision.
    ''' </summary>
    Private ReadOnly _rowTotals As New Dictionary(Of String, Decimal)(StringComparer.Ordinal)
    Private ReadOnly _columnTotals As New Dictionary(Of String, Decimal)(StringComparer.Ordinal)
    Private ReadOnly _cellHits As New List(Of PivotCellHit)()

    Private _grandTotal As Decimal
    ''' <summary>
    ''' Every mutation bumps _summaryRevision; the cache revision starts at -1, so the first read
    ''' always computes.
    ''' </summary>
    Private _summaryRevision As Integer
    Private _summaryCacheRevision As Integer = -1
    Private _title As String = "Pivot table"
    Private _selectedRowKey As String = String.Empty
    Private _selectedColumnKey As String = String.Empty
    Private _hoverRowKey As String = String.Empty
    Private _hoverColumnKey As String = String.Empty
    Private _pressedRowKey As String = String.Empty
    Private _pressedColumnKey As String = String.Empty
    ''' <summary>
    ''' Index of the first drawn row; _leftColumnIndex is the first drawn column.
    ''' </summary>
    Private _topRowIndex As Integer
    Private _leftColumnIndex As Integer
    ''' <summary>
    ''' Window sizes that rendering recomputes from the available space; selection and wheel code
    ''' use the values from the last draw.
    ''' </summary>
    Private _rowViewportCapacity As Integer = 9
    Private _columnViewportCapacity As Integer = 5
    Private _contentRect As SKRect = SKRect.Empty
    Private _gridRect As SKRect = SKRect.Empty
    Private _lastDpi As Single = 1.0F
    Private _selectionMotionRunner As Privarex.UI.Motion.DRAVOLIOMotionTimelineRunner
    Private _selectionMotionFromRowKey As String = String.Empty
    Private _selectionMotionFromColumnKey As String = String.Empty
    Private _selectionMotionToRowKey As String = String.Empty
    Private _selectionMotionToColumnKey As String = String.Empty
    ''' <summary>
    ''' Overlay interpolation from 0 to 1; 1 means no motion is in flight.
    ''' </summary>
    Private _selectionMotionProgress As Single = 1.0F
    Private _hasSelectionMotion As Boolean
    ''' <summary>
    ''' Window sizes used only by the diagnostic helpers; they start equal to the render defaults
    ''' but are never updated by rendering.
    ''' </summary>
    Private _diagnosticRowViewportCapacity As Integer = 9
    Private _diagnosticColumnViewportCapacity As Integer = 5

    Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIOPivotTable
        Return New DRAVOLIOPivotTable() With {
            ._title = DRAVOLIOPivotTablePolicy.NormalizeTitle(title)
        }
    End Function

    Public Event PivotTableChanged As EventHandler

    Public Event SelectedCellChanged As EventHandler

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' Only a change after normalization triggers layout and redraw.
            Dim normalized = DRAVOLIOPivotTablePolicy.NormalizeTitle(value)
            If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
            _title = normalized
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOPivotTable.Title")
            InvalidateVisual()
        End Set
    End Property

    Public ReadOnly Property RowCount As Integer
        Get
            Return _rows.Count
        End Get
    End Property

    Public ReadOnly Property ColumnCount As Integer
        Get
            Return _columns.Count
        End Get
    End Property

    Public ReadOnly Property SelectedRowKey As String
        Get
            Return _selectedRowKey
        End Get
    End Property

    Public ReadOnly Property SelectedColumnKey As String
        Get
            Return _selectedColumnKey
        End Get
    End Property

    Public ReadOnly Property GrandTotal As Decimal
        Get
            EnsureSummaryCache()
            Return _grandTotal
        End Get
    End Property

    Public ReadOnly Property SummaryText As String
        Get
            ' Reading GrandTotal refreshes the summary cache if it is stale.
            Return DRAVOLIOPivotTablePolicy.BuildSummary(RowCount, ColumnCount, GrandTotal)
        End Get
    End Property

    Public Function GetRowKeys() As IReadOnlyList(Of String)
        Dim keys As New List(Of String)()
        For Each row In _rows
            keys.Add(row.Key)
        Next

        ' Returns a snapshot of the keys, detached from later changes.
        Return New ReadOnlyCollection(Of String)(keys)
    End Function

    Public Function GetColumnKeys() As IReadOnlyList(Of String)
        Dim keys As New List(Of String)()
        For Each column In _columns
            keys.Add(column.Key)
        Next

        Return New ReadOnlyCollection(Of String)(keys)
    End Function

    Public Function AddColumn(columnKey As String, header As String) As DRAVOLIOPivotTable
        ' A manual edit first detaches any source, so the source cannot later replace this
        ' content.
        DetachPivotSourceIfManualMutation("DRAVOLIOPivotTable.AddColumn")
        ' At most 24 manual columns; further calls are silently ignored and still return Me. A
        ' source projection can hold up to 100.
        If _columns.Count >= 24 Then Return Me

        ' The policy normalizes the key using the 1-based position; an existing key makes the call
        ' a no-op, so the first header added for a key stays.
        Dim normalizedKey = DRAVOLIOPivotTablePolicy.NormalizeKey(columnKey, "column", _columns.Count + 1)
        If FindColumn(normalizedKey) IsNot Nothing Then Return Me

        Dim column As New PivotColumnState(normalizedKey, DRAVOLIOPivotTablePolicy.NormalizeColumnHeader(header))
        ' The index is recorded before Add, so it equals the new column's position in _columns.
        _columnIndexByKey.Add(column.Key, _columns.Count)
        _columns.Add(column)
        _columnLookup.Add(column.Key, column)
        _columnTotals(column.Key) = 0D
        InvalidateSummaryCache("DRAVOLIOPivotTable.AddColumn")
        ' Selects the first cell when nothing valid is selected yet, without raising
        ' SelectedCellChanged.
        EnsureSelectionExists()
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOPivotTable.AddColumn")
        InvalidateVisual()
        RaisePivotTableChangedSafe()
        Return Me
    End Function

    Public Function AddRow(rowKey As String, label As String) As DRAVOLIOPivotTable
        DetachPivotSourceIfManualMutation("DRAVOLIOPivotTable.AddRow")
        ' At most 256 manual rows, with the same silent no-op as for columns; a source projection
        ' can hold up to 1000.
        If _rows.Count >= 256 Then Return Me

        Dim normalizedKey = DRAVOLIOPivotTablePolicy.NormalizeKey(rowKey, "row", _rows.Count + 1)
        If FindRow(normalizedKey) IsNot Nothing Then Return Me

        Dim row As New PivotRowState(normalizedKey, DRAVOLIOPivotTablePolicy.NormalizeRowLabel(label))
        _rowIndexByKey.Add(row.Key, _rows.Count)
        _rows.Add(row)
        _rowLookup.Add(row.Key, row)
        _rowTotals(row.Key) = 0D
        InvalidateSummaryCache("DRAVOLIOPivotTable.AddRow")
        EnsureSelectionExists()
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOPivotTable.AddRow")
        InvalidateVisual()
        RaisePivotTableChangedSafe()
        Return Me
    End Function

    Public Function SetCellValue(rowKey As String, columnKey As String, value As Decimal) As DRAVOLIOPivotTable
        DetachPivotSourceIfManualMutation("DRAVOLIOPivotTable.SetCellValue")
        ' Keys get the same policy normalization as in AddRow and AddColumn, with 1 as the
        ' position; an unknown row or column makes the call a no-op.
        Dim row = FindRow(DRAVOLIOPivotTablePolicy.NormalizeKey(rowKey, "row", 1))
        Dim column = FindColumn(DRAVOLIOPivotTablePolicy.NormalizeKey(columnKey, "column", 1))
        If row Is Nothing OrElse column Is Nothing Then Return Me

        Dim cellKey = BuildCellKey(row.Key, column.Key)
        Dim currentValue As Decimal = 0D
        _values.TryGetValue(cellKey, currentValue)
        ' Writing the current value causes no invalidation and raises no event.
        If currentValue = value Then Return Me

        ' Storing zero removes the entry, which keeps _values sparse.
        If value = 0D Then
            _values.Remove(cellKey)
        Else
            _values(cellKey) = value
        End If

        InvalidateSummaryCache("DRAVOLIOPivotTable.SetCellValue")

        EnsureSelectionExists()
        InvalidateVisual()
        RaisePivotTableChangedSafe()
        Return Me
    End Function

    ''' <summary>
    ''' Looks up the raw dictionary without trimming or checking keys, so keys must match exactly as
    ''' stored; any miss returns 0.
    ''' </summary>
    Public Function GetCellValue(rowKey As String, columnKey As String) As Decimal
        Dim result As Decimal = 0D
        _values.TryGetValue(BuildCellKey(rowKey, columnKey), result)
        Return result
    End Function

    Public Function GetRowTotal(rowKey As String) As Decimal
        Dim row = FindRow(rowKey)
        If row Is Nothing Then Return 0D

        ' Totals are rebuilt here only if a mutation happened since the last read.
        EnsureSummaryCache()

        Dim result As Decimal = 0D
        If _rowTotals.TryGetValue(row.Key, result) Then Return result

        Return 0D
    End Function

    Public Function GetColumnTotal(columnKey As String) As Decimal
        Dim column = FindColumn(columnKey)
        If column Is Nothing Then Return 0D

        EnsureSummaryCache()

        Dim result As Decimal = 0D
        If _columnTotals.TryGetValue(column.Key, result) Then Return result

        Return 0D
    End Function

    ''' <summary>
    ''' Unlike EnsureCellVisible, this goes through SetSelection, which scrolls using the
    ''' render-time capacities and animates the move.
    ''' </summary>
    Public Function SelectCell(rowKey As String, columnKey As String) As Boolean
        Dim row = FindRow(rowKey)
        Dim column = FindColumn(columnKey)
        If row Is Nothing OrElse column Is Nothing Then Return False

        Dim rowIndex As Integer = -1
        Dim columnIndex As Integer = -1
        If Not _rowIndexByKey.TryGetValue(row.Key, rowIndex) Then Return False
        If Not _columnIndexByKey.TryGetValue(column.Key, columnIndex) Then Return False

        SetSelection(rowIndex, columnIndex, True)
        Return True
    End Function

    ''' <summary>
    ''' Removes all rows and every cell value; columns remain, and their totals become 0 on the next
    ''' summary rebuild.
    ''' </summary>
    Public Function ClearRows() As DRAVOLIOPivotTable
        DetachPivotSourceIfManualMutation("DRAVOLIOPivotTable.ClearRows")
        ' Any selection animation is stopped because its endpoint keys may no longer exist.
        StopSelectionMotion()
        _rows.Clear()
        _rowLookup.Clear()
        _rowIndexByKey.Clear()
        _values.Clear()
        InvalidateSummaryCache("DRAVOLIOPivotTable.ClearRows")
        _selectedRowKey = String.Empty
        _selectedColumnKey = String.Empty
        _hoverRowKey = String.Empty
        _hoverColumnKey = String.Empty
        _pressedRowKey = String.Empty
        _pressedColumnKey = String.Empty
        _topRowIndex = 0
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOPivotTable.ClearRows")
        InvalidateVisual()
        RaisePivotTableChangedSafe()
        Return Me
    End Function

    ''' <summary>
    ''' Removes all columns and values but leaves the selected row key as is.
    ''' </summary>
    Public Function ClearColumns() As DRAVOLIOPivotTable
        DetachPivotSourceIfManualMutation("DRAVOLIOPivotTable.ClearColumns")
        StopSelectionMotion()
        _columns.Clear()
        _columnLookup.Clear()
        _columnIndexByKey.Clear()
        _values.Clear()
        InvalidateSummaryCache("DRAVOLIOPivotTable.ClearColumns")
        _selectedColumnKey = String.Empty
        _hoverColumnKey = String.Empty
        _pressedColumnKey = String.Empty
        _leftColumnIndex = 0
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOPivotTable.ClearColumns")
        InvalidateVisual()
        RaisePivotTableChangedSafe()
        Return Me
    End Function

    ''' <summary>
    ''' Resets content, selection, hover, press and both scroll indexes; the title and size intent
    ''' are kept.
    ''' </summary>
    Public Function ClearAll() As DRAVOLIOPivotTable
        DetachPivotSourceIfManualMutation("DRAVOLIOPivotTable.ClearAll")
        StopSelectionMotion()
        _rows.Clear()
        _columns.Clear()
        _rowLookup.Clear()
        _columnLookup.Clear()
        _rowIndexByKey.Clear()
        _columnIndexByKey.Clear()
        _values.Clear()
        InvalidateSummaryCache("DRAVOLIOPivotTable.ClearAll")
        _selectedRowKey = String.Empty
        _selectedColumnKey = String.Empty
        _hoverRowKey = String.Empty
        _hoverColumnKey = String.Empty
        _pressedRowKey = String.Empty
        _pressedColumnKey = String.Empty
        _topRowIndex = 0
        _leftColumnIndex = 0
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOPivotTable.ClearAll")
        InvalidateVisual()
        RaisePivotTableChangedSafe()
        Return Me
    End Function

    Public Function WithTitle(value As String) As DRAVOLIOPivotTable
        Me.Title = value
        Return Me
    End Function

    Public Function WithSize(sizeIntent As Layout.DRAVOLIOSize) As DRAVOLIOPivotTable
        Me.SetSize(sizeIntent)
        Return Me
    End Function

    Friend Function GetPreferredLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetPreferredLayoutSize
        ' Both layout sizes come from the same intrinsic measurement, which reads a Nothing
        ' context as the default sizing context.
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Private Shared Function CreateSizeContext(context As Composition.DRAVOLIOLayoutMeasureContext) As Layout.DRAVOLIOSizeContext
        If context Is Nothing Then Return Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        Return context.ToSizeContext()
    End Function

    Friend Function MeasureIntrinsicSize(context As Layout.DRAVOLIOSizeContext, intent As Layout.DRAVOLIOSize) As Layout.DRAVOLIOSizeResult Implements Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim safeContext = Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        ' Fixed preferred size 920×500 and minimum 620×340 with 16 px insets; the number of rows
        ' and columns does not change the measured size, and width is capped at 1400 while height
        ' is unbounded.
        Dim preferred = New SKSize(920.0F, 500.0F)
        Dim minimum = New SKSize(620.0F, 340.0F)
        Return Layout.DRAVOLIOSizeResolver.FromMeasured(
            preferred,
            minimum,
            New SKSize(1400.0F, Single.PositiveInfinity),
            intent,
            safeContext,
            True,
            True,
            New Layout.DRAVOLIOLayoutInset(16.0F, 16.0F, 16.0F, 16.0F),
            Layout.DRAVOLIOLayoutInset.Empty,
            Layout.DRAVOLIOLayoutInset.Empty,
            False)
    End Function

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        ' Bounds of 1 px or less are skipped entirely; snapping can shrink them further, hence the
        ' second check below.
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        Dim dpi = Privarex.UI.General.PixelSnap.SafeDpi(ctx.Dpi)
        _lastDpi = dpi

        Dim outerRect = Privarex.UI.General.PixelSnap.SnapRect(pixelBounds, dpi)
        If outerRect.Width <= 1.0F OrElse outerRect.Height <= 1.0F Then Return

        ' The responsive plan decides the header, footer, row heights and visible maxima from the
        ' theme, bounds and size intent.
        Dim responsiveContext = Layout.DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, outerRect, Me.SizeIntent, DRAVOLIOPivotTableLayoutPlan.Thresholds)
        Dim plan = DRAVOLIOPivotTableLayoutPlan.Create(responsiveContext)
        ' _lastDpi is overwritten with the plan's DPI after being set from the context.
        _lastDpi = plan.Dpi

        _primitives.DrawCardSurface(canvas, ctx, outerRect, dpi, Me.ArchitectureContract, Theming.DRAVOLIOCardVisualStyle.Secondary)

        _contentRect = Privarex.UI.General.PixelSnap.SnapRect(Inset(outerRect, plan.ContentInsetPx), dpi)
        If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then Return

        ' Hit rectangles are cleared before drawing, so if the grid is skipped below, no cell can
        ' be hit until a full render runs.
        _cellHits.Clear()
        ' Direction comes from the policy, not from this control's settings; it drives column
        ' order, alignment and the meaning of the arrow keys.
        Dim isRightToLeft = DRAVOLIOPivotTablePolicy.ResolveRightToLeft()
        Dim accentColor = DRAVOLIOPivotTablePolicy.ResolveAccentColor(ctx)

        If plan.ShowHeader Then DrawHeader(canvas, ctx, _contentRect, plan, isRightToLeft)

        DrawGrid(canvas, ctx, _contentRect, plan, accentColor, isRightToLeft)

        If plan.ShowFooter Then DrawFooter(canvas, ctx, _contentRect, plan, isRightToLeft)
    End Sub

    Private Sub DrawHeader(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, content As SKRect, plan As DRAVOLIOPivotTableLayoutPlan, isRtl As Boolean)
        Dim dpi = plan.Dpi
        Dim headerRect As New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
        Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, headerRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Title, DRAVOLIOPivotTablePolicy.ResolvePrimaryTextColor(ctx), If(isRtl, Values.TypographyTextPrimitives.TextAlign.Right, Values.TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)

        If plan.ShowHeaderSummary Then
            ' The summary gets at most half the header width and sits opposite the title.
            Dim summaryWidth = Math.Min(plan.SummaryWidthPx, headerRect.Width * 0.5F)
            Dim summaryRect = If(isRtl,
                 New SKRect(headerRect.Left, headerRect.Top, headerRect.Left + summaryWidth, headerRect.Bottom),
                 New SKRect(headerRect.Right - summaryWidth, headerRect.Top, headerRect.Right, headerRect.Bottom))
            Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, SummaryText, summaryRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOPivotTablePolicy.ResolveMutedTextColor(ctx), If(isRtl, Values.TypographyTextPrimitives.TextAlign.Left, Values.TypographyTextPrimitives.TextAlign.Right), False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        End If
    End Sub

    Private Sub DrawGrid(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, content As SKRect, plan As DRAVOLIOPivotTableLayoutPlan, accent As SKColor, isRtl As Boolean)
        Dim dpi = plan.Dpi
        Dim gridTop = content.Top + plan.HeaderHeightPx + plan.HeaderGapPx
        Dim gridBottom = content.Bottom - plan.FooterHeightPx - plan.FooterGapPx
        Dim gridRect = New SKRect(content.Left, gridTop, content.Right, gridBottom)
        ' Stored so that wheel handling can test whether the pointer is over the grid.
        _gridRect = Privarex.UI.General.PixelSnap.SnapRect(gridRect, dpi)
        If _gridRect.Width <= 1.0F OrElse _gridRect.Height <= 1.0F Then Return

        Using panelFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(18)}
            canvas.DrawRoundRect(_gridRect, 18.0F * dpi, 18.0F * dpi, panelFill)
        End Using

        Using panelStroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(48)}
            canvas.DrawRoundRect(_gridRect, 18.0F * dpi, 18.0F * dpi, panelStroke)
        End Using

        Dim columnHeaderRect = New SKRect(_gridRect.Left, _gridRect.Top, _gridRect.Right, _gridRect.Top + plan.GridHeaderHeightPx)
        DrawColumnHeaders(canvas, ctx, columnHeaderRect, plan, accent, isRtl)

        ' Rows are laid out inside the grid below the column header, inset on every side.
        Dim rowsRect = New SKRect(_gridRect.Left + plan.GridInnerInsetPx, columnHeaderRect.Bottom + plan.GridInnerInsetPx, _gridRect.Right - plan.GridInnerInsetPx, _gridRect.Bottom - plan.GridInnerInsetPx)
        DrawRows(canvas, ctx, rowsRect, plan, accent, isRtl)
    End Sub

    Private Sub DrawColumnHeaders(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, headerRect As SKRect, plan As DRAVOLIOPivotTableLayoutPlan, accent As SKColor, isRtl As Boolean)
        Dim dpi = plan.Dpi
        Using headerFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(24)}
            canvas.DrawRoundRect(headerRect, 18.0F * dpi, 18.0F * dpi, headerFill)
        End Using

        ' Computing the value column rects here also updates _columnViewportCapacity and clamps
        ' _leftColumnIndex before any row is drawn.
        Dim rowHeaderRect = GetRowHeaderRect(headerRect, dpi, isRtl)
        Dim totalColumnRect = GetTotalColumnRect(headerRect, rowHeaderRect, dpi, isRtl)
        Dim valueColumnRects = GetVisibleValueColumnRects(headerRect, rowHeaderRect, totalColumnRect, dpi, isRtl, plan.MaxVisibleColumns)
        Dim align = If(isRtl, Values.TypographyTextPrimitives.TextAlign.Right, Values.TypographyTextPrimitives.TextAlign.Left)

        Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Group", InsetHorizontal(rowHeaderRect, 12.0F * dpi), dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOPivotTablePolicy.ResolveMutedTextColor(ctx), align, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        For index = 0 To valueColumnRects.Count - 1
            ' Rect positions are offsets from the left column index, so the header shows the same
            ' window of columns as the rows.
            Dim columnIndex = _leftColumnIndex + index
            If columnIndex >= _columns.Count Then Continue For

            ' A column header is highlighted when it is selected or hovered.
            Dim highlighted As Boolean = String.Equals(_columns(columnIndex).Key, _selectedColumnKey, StringComparison.Ordinal) OrElse String.Equals(_columns(columnIndex).Key, _hoverColumnKey, StringComparison.Ordinal)
            If highlighted Then
                Using highlightFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(34)}
                    canvas.DrawRoundRect(valueColumnRects(index), 12.0F * dpi, 12.0F * dpi, highlightFill)
                End Using
            End If

            Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _columns(columnIndex).Header, InsetHorizontal(valueColumnRects(index), 12.0F * dpi), dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, If(highlighted, DRAVOLIOPivotTablePolicy.ResolvePrimaryTextColor(ctx), DRAVOLIOPivotTablePolicy.ResolveMutedTextColor(ctx)), align, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            DrawVerticalDivider(canvas, valueColumnRects(index), dpi, accent)
        Next

        Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Total", InsetHorizontal(totalColumnRect, 12.0F * dpi), dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOPivotTablePolicy.ResolvePrimaryTextColor(ctx), If(isRtl, Values.TypographyTextPrimitives.TextAlign.Right, Values.TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        DrawVerticalDivider(canvas, totalColumnRect, dpi, accent)
    End Sub

    Private Sub DrawRows(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, rowsRect As SKRect, plan As DRAVOLIOPivotTableLayoutPlan, accent As SKColor, isRtl As Boolean)
        Dim dpi = plan.Dpi
        If _rows.Count = 0 OrElse _columns.Count = 0 Then
            Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No pivot rows yet", rowsRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOPivotTablePolicy.ResolveMutedTextColor(ctx).WithAlpha(132), Values.TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            Return
        End If

        ' Runs before the row capacity for this frame is computed below, so the row clamp uses the
        ' previous capacity, while the column capacity was already refreshed by DrawColumnHeaders.
        NormalizeViewState()

        Dim rowHeight = plan.RowHeightPx
        Dim rowGap = plan.RowGapPx
        Dim rowHeaderTemplate = GetRowHeaderRect(rowsRect, dpi, isRtl)
        Dim totalColumnTemplate = GetTotalColumnRect(rowsRect, rowHeaderTemplate, dpi, isRtl)
        Dim valueTemplates = GetVisibleValueColumnRects(rowsRect, rowHeaderTemplate, totalColumnTemplate, dpi, isRtl, plan.MaxVisibleColumns)
        ' The last row needs no trailing gap, so one gap is added to the height. Example: height
        ' 300, row 40, gap 4 gives floor(304 / 44) = 6.
        Dim visibleCapacity = Math.Max(1, CInt(Math.Floor((rowsRect.Height + rowGap) / (rowHeight + rowGap))))
        Dim previousRowViewportCapacity = _rowViewportCapacity
        _rowViewportCapacity = Math.Max(1, Math.Min(plan.MaxVisibleRows, visibleCapacity))
        ' A new capacity brings the selected row back into view; otherwise the top row stays where
        ' the wheel left it, as clamped by NormalizeViewState above.
        If _rowViewportCapacity <> previousRowViewportCapacity Then
            _topRowIndex = DRAVOLIOPivotTablePolicy.EnsureVisibleIndex(GetSelectedRowIndex(), _topRowIndex, _rows.Count, _rowViewportCapacity)
        End If
        ' Fewer rows than the capacity are drawn only when the table has fewer rows left below the
        ' top index.
        Dim visibleRowCount = Math.Min(_rowViewportCapacity, _rows.Count - _topRowIndex)
        If visibleRowCount <= 0 Then Return

        For rowOffset = 0 To visibleRowCount - 1
            Dim rowIndex = _topRowIndex + rowOffset
            Dim rowTop = rowsRect.Top + rowOffset * (rowHeight + rowGap)
            Dim rowRect = Privarex.UI.General.PixelSnap.SnapRect(New SKRect(rowsRect.Left, rowTop, rowsRect.Right, rowTop + rowHeight), dpi)
            DrawRow(canvas, ctx, rowRect, rowHeaderTemplate, valueTemplates, totalColumnTemplate, rowIndex, dpi, accent, isRtl)
        Next

        ' Drawn after all rows so the moving highlight sits above every cell.
        DrawSelectionMotionOverlay(canvas, rowsRect, valueTemplates, rowHeight, rowGap, dpi, accent)
    End Sub

    Private Sub DrawRow(canvas As SKCanvas,
                        ctx As Theming.DRAVOLIOThemeContext,
                        rowRect As SKRect,
                        rowHeaderTemplate As SKRect,
                        valueTemplates As List(Of SKRect),
                        totalTemplate As SKRect,
                        rowIndex As Integer,
                        dpi As Single,
                        accent As SKColor,
                        isRtl As Boolean)
        Dim row = _rows(rowIndex)
        Dim rowHeaderRect = New SKRect(rowHeaderTemplate.Left, rowRect.Top, rowHeaderTemplate.Right, rowRect.Bottom)
        Dim totalRect = New SKRect(totalTemplate.Left, rowRect.Top, totalTemplate.Right, rowRect.Bottom)

        ' The row label is tinted when the row is selected or hovered.
        Dim rowActive As Boolean = String.Equals(row.Key, _selectedRowKey, StringComparison.Ordinal) OrElse String.Equals(row.Key, _hoverRowKey, StringComparison.Ordinal)
        If rowActive Then
            Using rowFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(30)}
                canvas.DrawRoundRect(rowHeaderRect, 12.0F * dpi, 12.0F * dpi, rowFill)
            End Using
        End If

        Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, row.Label, InsetHorizontal(rowHeaderRect, 12.0F * dpi), dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, If(rowActive, DRAVOLIOPivotTablePolicy.ResolvePrimaryTextColor(ctx), DRAVOLIOPivotTablePolicy.ResolveMutedTextColor(ctx)), If(isRtl, Values.TypographyTextPrimitives.TextAlign.Right, Values.TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        For index = 0 To valueTemplates.Count - 1
            Dim columnIndex = _leftColumnIndex + index
            If columnIndex >= _columns.Count Then Continue For

            Dim column = _columns(columnIndex)
            Dim cellRect As New SKRect(valueTemplates(index).Left, rowRect.Top, valueTemplates(index).Right, rowRect.Bottom)
            DrawValueCell(canvas, ctx, cellRect, row, column, rowIndex, columnIndex, dpi, accent, isRtl)
            DrawVerticalDivider(canvas, cellRect, dpi, accent)
        Next

        ' Row totals come from the summary cache, which the first call in a frame refreshes if
        ' needed.
        DrawTotalCell(canvas, ctx, totalRect, DRAVOLIOPivotTablePolicy.FormatValue(GetRowTotal(row.Key)), dpi, accent, isRtl)
        DrawVerticalDivider(canvas, totalRect, dpi, accent)
    End Sub

    Private Sub DrawValueCell(canvas As SKCanvas,
                              ctx As Theming.DRAVOLIOThemeContext,
                              rect As SKRect,
                              row As PivotRowState,
                              column As PivotColumnState,
                              rowIndex As Integer,
                              columnIndex As Integer,
                              dpi As Single,
                              accent As SKColor,
                              isRtl As Boolean)
        Dim isSelected = String.Equals(row.Key, _selectedRowKey, StringComparison.Ordinal) AndAlso String.Equals(column.Key, _selectedColumnKey, StringComparison.Ordinal)
        ' While the overlay animates to or from this cell, the static selection fill and stroke
        ' are suppressed so the highlight is not drawn twice.
        If isSelected AndAlso IsSelectionMotionEndpoint(row.Key, column.Key) Then
            isSelected = False
        End If
        Dim isHovered = String.Equals(row.Key, _hoverRowKey, StringComparison.Ordinal) AndAlso String.Equals(column.Key, _hoverColumnKey, StringComparison.Ordinal)
        Dim isPressed = String.Equals(row.Key, _pressedRowKey, StringComparison.Ordinal) AndAlso String.Equals(column.Key, _pressedColumnKey, StringComparison.Ordinal)
        Dim isRowActive = String.Equals(row.Key, _selectedRowKey, StringComparison.Ordinal) OrElse String.Equals(row.Key, _hoverRowKey, StringComparison.Ordinal)
        Dim isColumnActive = String.Equals(column.Key, _selectedColumnKey, StringComparison.Ordinal) OrElse String.Equals(column.Key, _hoverColumnKey, StringComparison.Ordinal)
        Dim fillColor = SKColors.Transparent
        If isRowActive OrElse isColumnActive Then
            fillColor = accent.WithAlpha(16)
        End If

        ' Later checks override earlier ones: pressed beats hover, hover beats selected, and
        ' selected beats the row or column tint.
        If isSelected Then fillColor = accent.WithAlpha(78)
        If isHovered Then fillColor = accent.WithAlpha(34)
        If isPressed Then fillColor = accent.WithAlpha(58)
        If fillColor.Alpha > 0 Then
            Using cellFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = fillColor}
                canvas.DrawRoundRect(rect, 12.0F * dpi, 12.0F * dpi, cellFill)
            End Using
        End If

        If isSelected Then
            Using focusStroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(150)}
                canvas.DrawRoundRect(rect, 12.0F * dpi, 12.0F * dpi, focusStroke)
            End Using
        End If

        Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, DRAVOLIOPivotTablePolicy.FormatValue(GetCellValue(row.Key, column.Key)), InsetHorizontal(rect, 12.0F * dpi), dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOPivotTablePolicy.ResolvePrimaryTextColor(ctx), If(isRtl, Values.TypographyTextPrimitives.TextAlign.Left, Values.TypographyTextPrimitives.TextAlign.Right), False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        ' Cells are registered in draw order, and HitTestCell returns the first rectangle that
        ' contains the point.
        _cellHits.Add(New PivotCellHit(row.Key, column.Key, rect))
    End Sub

    Private Function ResolveSelectionMotionCellRect(rowKey As String,
                                                    columnKey As String,
                                                    rowsRect As SKRect,
                                                    valueTemplates As List(Of SKRect),
                                                    rowHeight As Single,
                                                    rowGap As Single,
                                                    dpi As Single) As SKRect
        ' Blank keys mean no endpoint, and the empty rect that results cancels the overlay.
        If String.IsNullOrWhiteSpace(rowKey) OrElse String.IsNullOrWhiteSpace(columnKey) Then Return SKRect.Empty

        Dim rowIndex As Integer = -1
        Dim columnIndex As Integer = -1
        If Not _rowIndexByKey.TryGetValue(rowKey, rowIndex) Then Return SKRect.Empty
        If Not _columnIndexByKey.TryGetValue(columnKey, columnIndex) Then Return SKRect.Empty
        ' An endpoint outside the current window also gives an empty rect, even if the cell
        ' exists.
        If rowIndex < _topRowIndex OrElse rowIndex >= _topRowIndex + Math.Max(1, _rowViewportCapacity) Then Return SKRect.Empty
        If columnIndex < _leftColumnIndex OrElse columnIndex >= _leftColumnIndex + Math.Max(1, _columnViewportCapacity) Then Return SKRect.Empty

        Dim rowOffset = rowIndex - _topRowIndex
        Dim columnOffset = columnIndex - _leftColumnIndex
        If valueTemplates Is Nothing OrElse columnOffset < 0 OrElse columnOffset >= valueTemplates.Count Then Return SKRect.Empty

        ' The rect is rebuilt from the column template and the row offset, the same arithmetic
        ' DrawRows uses for the row's position.
        Dim columnRect = valueTemplates(columnOffset)
        Dim top = rowsRect.Top + rowOffset * (rowHeight + rowGap)
        Return Privarex.UI.General.PixelSnap.SnapRect(New SKRect(columnRect.Left, top, columnRect.Right, top + rowHeight), dpi)
    End Function

    Private Sub DrawSelectionMotionOverlay(canvas As SKCanvas,
                                           rowsRect As SKRect,
                                           valueTemplates As List(Of SKRect),
                                           rowHeight As Single,
                                           rowGap As Single,
                                           dpi As Single,
                                           accent As SKColor)
        If canvas Is Nothing OrElse Not IsSelectionMotionActive() Then Return

        Dim fromRect = ResolveSelectionMotionCellRect(_selectionMotionFromRowKey, _selectionMotionFromColumnKey, rowsRect, valueTemplates, rowHeight, rowGap, dpi)
        Dim toRect = ResolveSelectionMotionCellRect(_selectionMotionToRowKey, _selectionMotionToColumnKey, rowsRect, valueTemplates, rowHeight, rowGap, dpi)
        ' Both ends must be inside the window; otherwise the overlay is skipped for this frame.
        If fromRect.IsEmpty OrElse toRect.IsEmpty Then Return

        ' Linear interpolation of every edge. Example: a left edge moving from 100 to 200 at
        ' progress 0.25 gives 125.
        Dim progress = Math.Max(0.0F, Math.Min(1.0F, _selectionMotionProgress))
        Dim rect As New SKRect(
            fromRect.Left + ((toRect.Left - fromRect.Left) * progress),
            fromRect.Top + ((toRect.Top - fromRect.Top) * progress),
            fromRect.Right + ((toRect.Right - fromRect.Right) * progress),
            fromRect.Bottom + ((toRect.Bottom - fromRect.Bottom) * progress))
        rect = Privarex.UI.General.PixelSnap.SnapRect(rect, dpi)

        Using overlayFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(78)}
            Using overlayStroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(150)}
                canvas.DrawRoundRect(rect, 12.0F * dpi, 12.0F * dpi, overlayFill)
                canvas.DrawRoundRect(rect, 12.0F * dpi, 12.0F * dpi, overlayStroke)
            End Using
        End Using
    End Sub

    Private Sub DrawTotalCell(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, rect As SKRect, text As String, dpi As Single, accent As SKColor, isRtl As Boolean)
        ' Total cells always get the same fixed tint, whatever the selection or hover state.
        Using totalFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(CByte(Math.Min(255, 50)))}
            canvas.DrawRoundRect(rect, 12.0F * dpi, 12.0F * dpi, totalFill)
        End Using

        Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, InsetHorizontal(rect, 12.0F * dpi), dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOPivotTablePolicy.ResolvePrimaryTextColor(ctx), If(isRtl, Values.TypographyTextPrimitives.TextAlign.Left, Values.TypographyTextPrimitives.TextAlign.Right), False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub

    Private Sub DrawFooter(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, content As SKRect, plan As DRAVOLIOPivotTableLayoutPlan, isRtl As Boolean)
        Dim dpi = plan.Dpi
        Dim footerRect As New SKRect(content.Left, content.Bottom - plan.FooterHeightPx, content.Right, content.Bottom)
        ' The footer shows the selected keys, not the labels, plus the cell value.
        Dim selectedText = If(_selectedRowKey.Length = 0 OrElse _selectedColumnKey.Length = 0,
                              "No cell selected",
                              "Selected: " & _selectedRowKey & " / " & _selectedColumnKey & " = " & DRAVOLIOPivotTablePolicy.FormatValue(GetCellValue(_selectedRowKey, _selectedColumnKey)))
        Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, selectedText, footerRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOPivotTablePolicy.ResolveMutedTextColor(ctx), If(isRtl, Values.TypographyTextPrimitives.TextAlign.Right, Values.TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub

    Private Sub StartSelectionMotion(previousRowKey As String, previousColumnKey As String, nextRowKey As String, nextColumnKey As String)
        ' Any running motion is disposed first, so a rapid sequence of moves starts each new
        ' motion from the last selected cell, not from the overlay's current position.
        StopSelectionMotion()

        Dim fromRow = (If(previousRowKey, String.Empty)).Trim()
        Dim fromColumn = (If(previousColumnKey, String.Empty)).Trim()
        Dim toRow = (If(nextRowKey, String.Empty)).Trim()
        Dim toColumn = (If(nextColumnKey, String.Empty)).Trim()
        ' No motion when either end is blank, as on a first selection, or when the cell has not
        ' changed.
        If fromRow.Length = 0 OrElse fromColumn.Length = 0 OrElse toRow.Length = 0 OrElse toColumn.Length = 0 Then Return
        If String.Equals(fromRow, toRow, StringComparison.Ordinal) AndAlso String.Equals(fromColumn, toColumn, StringComparison.Ordinal) Then Return

        _selectionMotionFromRowKey = fromRow
        _selectionMotionFromColumnKey = fromColumn
        _selectionMotionToRowKey = toRow
        _selectionMotionToColumnKey = toColumn
        _selectionMotionProgress = 0.0F
        _hasSelectionMotion = True

        Dim transitionPlan = Privarex.UI.Motion.DRAVOLIOMotionSystem.CreateTransitionPlan(Privarex.UI.Motion.DRAVOLIOMotionTokenId.SelectionMove, 0.0F, 1.0F)
        ' When the motion system says not to animate, completion runs at once, and the new
        ' selection is drawn statically.
        If Not transitionPlan.ShouldAnimate Then
            CompleteSelectionMotionFrame(Nothing)
            Return
        End If

        ' The runner is given InvalidateVisual, ApplySelectionMotionFrame and
        ' CompleteSelectionMotionFrame as its callbacks.
        _selectionMotionRunner = Privarex.UI.Motion.DRAVOLIOMotionSystem.CreateTimelineRunner(
            Me,
            "DRAVOLIOPivotTable.Selection",
            transitionPlan,
            AddressOf InvalidateVisual,
            AddressOf ApplySelectionMotionFrame,
            AddressOf CompleteSelectionMotionFrame,
            Nothing)
        _selectionMotionRunner.Start()
    End Sub

    Private Sub ApplySelectionMotionFrame(frame As Privarex.UI.Motion.DRAVOLIOMotionFrame)
        If frame Is Nothing Then Return
        ' Frame values are clamped before use, and the overlay clamps them again when drawing.
        _selectionMotionProgress = Privarex.UI.Motion.DRAVOLIOMotionSystem.ClampProgress(frame.Value)
        InvalidateVisual()
    End Sub

    Private Sub CompleteSelectionMotionFrame(frame As Privarex.UI.Motion.DRAVOLIOMotionFrame)
        ' The endpoint keys stay set, but they stop having any effect because
        ' IsSelectionMotionActive now returns False.
        _selectionMotionProgress = 1.0F
        _hasSelectionMotion = False
        _selectionMotionRunner = Nothing
        InvalidateVisual()
    End Sub

    Private Sub StopSelectionMotion()
        If _selectionMotionRunner IsNot Nothing Then
            _selectionMotionRunner.Dispose()
            _selectionMotionRunner = Nothing
        End If

        _hasSelectionMotion = False
        _selectionMotionProgress = 1.0F
        _selectionMotionFromRowKey = String.Empty
        _selectionMotionFromColumnKey = String.Empty
        _selectionMotionToRowKey = String.Empty
        _selectionMotionToColumnKey = String.Empty
    End Sub

    Private Function IsSelectionMotionActive() As Boolean
        ' All three must hold, so a completed or disposed runner ends both the overlay and the
        ' suppression of static selection styling.
        Return _hasSelectionMotion AndAlso _selectionMotionRunner IsNot Nothing AndAlso _selectionMotionRunner.IsRunning
    End Function

    Private Function IsSelectionMotionEndpoint(rowKey As String, columnKey As String) As Boolean
        If Not IsSelectionMotionActive() Then Return False

        Return (String.Equals(If(rowKey, String.Empty), _selectionMotionFromRowKey, StringComparison.Ordinal) AndAlso
                String.Equals(If(columnKey, String.Empty), _selectionMotionFromColumnKey, StringComparison.Ordinal)) OrElse
               (String.Equals(If(rowKey, String.Empty), _selectionMotionToRowKey, StringComparison.Ordinal) AndAlso
                String.Equals(If(columnKey, String.Empty), _selectionMotionToColumnKey, StringComparison.Ordinal))
    End Function

    Protected Overrides Sub OnMouseMove(ctx As Theming.DRAVOLIOThemeContext, ptPx As SKPoint)
        ' Uses the cell rectangles from the last render.
        Dim hit = HitTestCell(ptPx)
        Dim newRowKey = If(hit IsNot Nothing, hit.RowKey, String.Empty)
        Dim newColumnKey = If(hit IsNot Nothing, hit.ColumnKey, String.Empty)
        ' An unchanged hover target causes no redraw.
        If String.Equals(_hoverRowKey, newRowKey, StringComparison.Ordinal) AndAlso String.Equals(_hoverColumnKey, newColumnKey, StringComparison.Ordinal) Then Return

        _hoverRowKey = newRowKey
        _hoverColumnKey = newColumnKey
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnMouseDown(ctx As Theming.DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        ' Only this one button code is handled; any other button returns False.
        If button <> &H100000 Then Return False

        Dim hit = HitTestCell(ptPx)
        If hit Is Nothing Then Return False

        ' The press is recorded only over a cell; the selection itself waits for the release.
        _pressedRowKey = hit.RowKey
        _pressedColumnKey = hit.ColumnKey
        InvalidateVisual()
        Return True
    End Function

    Protected Overrides Function OnMouseUp(ctx As Theming.DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        If button <> &H100000 Then Return False

        Dim hit = HitTestCell(ptPx)
        Dim selected As Boolean = False
        ' A cell is selected only when the release lands on the pressed cell, so dragging off
        ' cancels the click.
        If hit IsNot Nothing AndAlso String.Equals(hit.RowKey, _pressedRowKey, StringComparison.Ordinal) AndAlso String.Equals(hit.ColumnKey, _pressedColumnKey, StringComparison.Ordinal) Then
            selected = SelectCell(hit.RowKey, hit.ColumnKey)
        End If

        _pressedRowKey = String.Empty
        _pressedColumnKey = String.Empty
        InvalidateVisual()
        ' Returns True only when a cell was selected, while the press state is cleared in every
        ' case.
        Return selected
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As Theming.DRAVOLIOThemeContext)
        _hoverRowKey = String.Empty
        _hoverColumnKey = String.Empty
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As Theming.DRAVOLIOThemeContext)
        _pressedRowKey = String.Empty
        _pressedColumnKey = String.Empty
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As Theming.DRAVOLIOThemeContext)
        _pressedRowKey = String.Empty
        _pressedColumnKey = String.Empty
        InvalidateVisual()
    End Sub

    Friend Overrides Function WantsPointerWheel(ctx As Theming.DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
        ' The wheel is claimed only over the grid and only when there are more rows than the
        ' window holds.
        Return Visible AndAlso Enabled AndAlso _gridRect.Contains(ptPx.X, ptPx.Y) AndAlso HasScrollableRowViewport()
    End Function

    Friend Overrides Function CanHandlePointerWheel(ctx As Theming.DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint) As Boolean
        If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then Return False

        ' Returns False at the end of the range in the delta's direction, so a wheel event that
        ' cannot scroll is not claimed.
        Return CanScrollRowViewport(delta)
    End Function

    Protected Overrides Sub OnMouseWheel(ctx As Theming.DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint)
        If Not CanScrollRowViewport(delta) Then Return

        ' Each wheel event moves by one row whatever the size of the delta, and a negative delta
        ' scrolls down. The selection is not moved, so it can scroll out of view.
        If delta < 0 Then
            _topRowIndex = Math.Min(ResolveRowViewportMaxTop(), _topRowIndex + 1)
        ElseIf delta > 0 Then
            _topRowIndex = Math.Max(0, _topRowIndex - 1)
        End If

        InvalidateVisual()
    End Sub

    Protected Overrides Function OnKeyDown(ctx As Theming.DRAVOLIOThemeContext, key As System.Windows.Forms.Keys) As Boolean
        If _rows.Count = 0 OrElse _columns.Count = 0 Then Return False

        Select Case key
            Case System.Windows.Forms.Keys.Left
                ' In right-to-left mode the horizontal keys are swapped, so Left moves to the next
                ' column index.
                MoveSelectionBy(0, If(DRAVOLIOPivotTablePolicy.ResolveRightToLeft(), 1, -1))
                Return True
            Case System.Windows.Forms.Keys.Right
                MoveSelectionBy(0, If(DRAVOLIOPivotTablePolicy.ResolveRightToLeft(), -1, 1))
                Return True
            Case System.Windows.Forms.Keys.Up
                MoveSelectionBy(-1, 0)
                Return True
            Case System.Windows.Forms.Keys.Down
                MoveSelectionBy(1, 0)
                Return True
            Case System.Windows.Forms.Keys.Home
                ' Home selects the first cell and End the last, both scrolled into view.
                SetSelection(0, 0, True)
                Return True
            Case System.Windows.Forms.Keys.End
                SetSelection(_rows.Count - 1, _columns.Count - 1, True)
                Return True
        End Select

        Return False
    End Function

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return Privarex.UI.Architecture.DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(Me.ArchitectureContract, Me.Visible, Me.Enabled)
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return Privarex.UI.Architecture.DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(Me.ArchitectureContract, Me.Visible, Me.Enabled, False)
    End Function

    Private Function GetRowHeaderRect(rect As SKRect, dpi As Single, isRtl As Boolean) As SKRect
        ' The label column takes 32% of the width but at least 210 px scaled by DPI, and never
        ' more than 46%. Example: at DPI 1, width 1000 gives 320, and width 500 gives 210.
        Dim labelWidth = Math.Max(210.0F * dpi, rect.Width * 0.32F)
        labelWidth = Math.Min(labelWidth, rect.Width * 0.46F)
        If isRtl Then Return New SKRect(rect.Right - labelWidth, rect.Top, rect.Right, rect.Bottom)
        Return New SKRect(rect.Left, rect.Top, rect.Left + labelWidth, rect.Bottom)
    End Function

    Private Function GetTotalColumnRect(rect As SKRect, rowHeaderRect As SKRect, dpi As Single, isRtl As Boolean) As SKRect
        ' The total column is 118 px scaled by DPI or 18% of the width, whichever is smaller, on
        ' the side opposite the labels.
        Dim totalWidth = Math.Min(118.0F * dpi, rect.Width * 0.18F)
        If isRtl Then Return New SKRect(rect.Left, rect.Top, rect.Left + totalWidth, rect.Bottom)
        Return New SKRect(rect.Right - totalWidth, rect.Top, rect.Right, rect.Bottom)
    End Function

    Private Function GetVisibleValueColumnRects(rect As SKRect, rowHeaderRect As SKRect, totalRect As SKRect, dpi As Single, isRtl As Boolean, maxVisibleColumns As Integer) As List(Of SKRect)
        Dim result As New List(Of SKRect)()
        ' Value columns fill the space between the label column and the total column, and the
        ' bounds swap in right-to-left mode.
        Dim areaStart = If(isRtl, totalRect.Right, rowHeaderRect.Right)
        Dim areaEnd = If(isRtl, rowHeaderRect.Left, totalRect.Left)
        Dim areaWidth = Math.Max(1.0F, areaEnd - areaStart)
        Dim preferredColumnWidth = Math.Max(76.0F * dpi, 1.0F)
        ' Each value column needs at least 76 px scaled by DPI. Example: a 600 px area at DPI 1
        ' fits 7, and with MaxVisibleColumns 5 the capacity becomes 5.
        Dim visibleCapacity = Math.Max(1, CInt(Math.Floor(areaWidth / preferredColumnWidth)))
        ' This layout helper also writes the shared capacity and clamps _leftColumnIndex, so
        ' calling it can change the scroll state.
        _columnViewportCapacity = Math.Max(1, Math.Min(Math.Max(1, maxVisibleColumns), visibleCapacity))
        Dim maxLeft = Math.Max(0, _columns.Count - _columnViewportCapacity)
        _leftColumnIndex = Math.Max(0, Math.Min(_leftColumnIndex, maxLeft))
        Dim visibleCount = Math.Min(_columnViewportCapacity, Math.Max(0, _columns.Count - _leftColumnIndex))
        If visibleCount <= 0 Then Return result

        ' The visible columns split the whole area evenly, so fewer columns are drawn wider.
        Dim columnWidth = areaWidth / visibleCount
        For index = 0 To visibleCount - 1
            If isRtl Then
                ' In right-to-left mode, columns are placed from the right edge, so the first
                ' visible column is the rightmost one.
                Dim right = areaEnd - index * columnWidth
                result.Add(New SKRect(right - columnWidth, rect.Top, right, rect.Bottom))
            Else
                Dim left = areaStart + index * columnWidth
                result.Add(New SKRect(left, rect.Top, left + columnWidth, rect.Bottom))
            End If
        Next

        Return result
    End Function

    Private Function HitTestCell(point As SKPoint) As PivotCellHit
        For Each hit In _cellHits
            If hit.Rect.Contains(point) Then Return hit
        Next

        Return Nothing
    End Function

    Private Function HasScrollableRowViewport() As Boolean
        ' Uses the render-time capacity, which is 9 until the first draw.
        Return _rows.Count > Math.Max(1, _rowViewportCapacity)
    End Function

    ''' <summary>
    ''' Largest top index that still fills the window, or 0 when all rows fit.
    ''' </summary>
    Private Function ResolveRowViewportMaxTop() As Integer
        Return Math.Max(0, _rows.Count - Math.Max(1, _rowViewportCapacity))
    End Function

    Private Function CanScrollRowViewport(delta As Integer) As Boolean
        If Not HasScrollableRowViewport() Then Return False

        Dim maxTop = ResolveRowViewportMaxTop()
        If delta < 0 Then Return _topRowIndex < maxTop
        If delta > 0 Then Return _topRowIndex > 0

        Return False
    End Function

    Private Sub MoveSelectionBy(rowDelta As Integer, columnDelta As Integer)
        ' The selection is repaired first, so a missing selection starts from the first cell
        ' instead of index -1.
        EnsureSelectionExists()

        Dim rowIndex = GetSelectedRowIndex()
        Dim columnIndex = GetSelectedColumnIndex()
        ' Targets past an edge are passed to ClampIndex inside SetSelection.
        SetSelection(rowIndex + rowDelta, columnIndex + columnDelta, True)
    End Sub

    Private Sub SetSelection(rowIndex As Integer, columnIndex As Integer, shouldRaiseSelectionEvent As Boolean)
        Dim safeRowIndex = DRAVOLIOPivotTablePolicy.ClampIndex(rowIndex, _rows.Count)
        Dim safeColumnIndex = DRAVOLIOPivotTablePolicy.ClampIndex(columnIndex, _columns.Count)
        ' A negative index on either axis clears the selection and stops any motion without
        ' raising an event.
        If safeRowIndex < 0 OrElse safeColumnIndex < 0 Then
            StopSelectionMotion()
            _selectedRowKey = String.Empty
            _selectedColumnKey = String.Empty
            Return
        End If

        Dim newRowKey = _rows(safeRowIndex).Key
        Dim newColumnKey = _columns(safeColumnIndex).Key
        Dim previousRowKey = _selectedRowKey
        Dim previousColumnKey = _selectedColumnKey
        Dim selectionChanged = Not String.Equals(previousRowKey, newRowKey, StringComparison.Ordinal) OrElse
                               Not String.Equals(previousColumnKey, newColumnKey, StringComparison.Ordinal)
        _selectedRowKey = newRowKey
        _selectedColumnKey = newColumnKey
        ' Both axes are scrolled so the new cell falls inside the window sizes from the last
        ' render.
        _topRowIndex = DRAVOLIOPivotTablePolicy.EnsureVisibleIndex(safeRowIndex, _topRowIndex, _rows.Count, Math.Max(1, _rowViewportCapacity))
        _leftColumnIndex = DRAVOLIOPivotTablePolicy.EnsureVisibleIndex(safeColumnIndex, _leftColumnIndex, _columns.Count, Math.Max(1, _columnViewportCapacity))
        If selectionChanged Then
            StartSelectionMotion(previousRowKey, previousColumnKey, newRowKey, newColumnKey)
        End If
        InvalidateVisual()
        ' shouldRaiseSelectionEvent is False only for the silent repair in EnsureSelectionExists,
        ' although the motion still starts.
        If selectionChanged AndAlso shouldRaiseSelectionEvent Then
            RaiseSelectedCellChangedSafe()
        End If
    End Sub

    Private Sub EnsureSelectionExists()
        If _rows.Count = 0 OrElse _columns.Count = 0 Then
            _selectedRowKey = String.Empty
            _selectedColumnKey = String.Empty
            Return
        End If

        ' A missing or stale selection is repaired by silently selecting the first cell.
        If FindRow(_selectedRowKey) Is Nothing OrElse FindColumn(_selectedColumnKey) Is Nothing Then SetSelection(0, 0, False)
    End Sub

    Private Sub NormalizeViewState()
        EnsureSelectionExists()
        ' Rows are only clamped, so the position set by the wheel survives, while columns are
        ' scrolled to show the selected column.
        _topRowIndex = Math.Max(0, Math.Min(_topRowIndex, ResolveRowViewportMaxTop()))
        _leftColumnIndex = DRAVOLIOPivotTablePolicy.EnsureVisibleIndex(GetSelectedColumnIndex(), _leftColumnIndex, _columns.Count, Math.Max(1, _columnViewportCapacity))
    End Sub

    Private Function GetSelectedRowIndex() As Integer
        Dim result As Integer = -1
        If _rowIndexByKey.TryGetValue(_selectedRowKey, result) Then Return result
        Return -1
    End Function

    Private Function GetSelectedColumnIndex() As Integer
        Dim result As Integer = -1
        If _columnIndexByKey.TryGetValue(_selectedColumnKey, result) Then Return result
        Return -1
    End Function

    Private Function FindRow(rowKey As String) As PivotRowState
        ' Keys are trimmed, and Nothing or blank keys never match a row.
        Dim normalized = (If(rowKey, String.Empty)).Trim()
        If normalized.Length = 0 Then Return Nothing
        Dim result As PivotRowState = Nothing
        If _rowLookup.TryGetValue(normalized, result) Then Return result
        Return Nothing
    End Function

    Private Function FindColumn(columnKey As String) As PivotColumnState
        Dim normalized = (If(columnKey, String.Empty)).Trim()
        If normalized.Length = 0 Then Return Nothing
        Dim result As PivotColumnState = Nothing
        If _columnLookup.TryGetValue(normalized, result) Then Return result
        Return Nothing
    End Function

    Private Sub EnsureSummaryCache()
        ' Nothing to do while the revisions match; every mutation bumps _summaryRevision.
        If _summaryCacheRevision = _summaryRevision Then Return

        _rowTotals.Clear()
        _columnTotals.Clear()
        _grandTotal = 0D

        For Each row In _rows
            ' Each row and column is seeded with zero, so rows and columns without values still
            ' have a total entry.
            _rowTotals(row.Key) = 0D
        Next

        For Each column In _columns
            _columnTotals(column.Key) = 0D
        Next

        For Each pair In _values
            If pair.Value = 0D Then Continue For

            Dim rowKey As String = String.Empty
            Dim columnKey As String = String.Empty
            ' Keys that fail to split, or that name rows or columns no longer present, are
            ' ignored, so stale values never reach the totals.
            If Not TrySplitCellKey(pair.Key, rowKey, columnKey) Then Continue For
            If Not _rowLookup.ContainsKey(rowKey) OrElse Not _columnLookup.ContainsKey(columnKey) Then Continue For

            _rowTotals(rowKey) += pair.Value
            _columnTotals(columnKey) += pair.Value
            _grandTotal += pair.Value
        Next

        _summaryCacheRevision = _summaryRevision
    End Sub

    Private Sub InvalidateSummaryCache(reason As String)
        ' At the maximum, the revision wraps to 0 and the cache revision is reset to -1, so the
        ' two cannot match until the cache is rebuilt.
        If _summaryRevision = Integer.MaxValue Then
            _summaryRevision = 0
            _summaryCacheRevision = -1
        Else
            _summaryRevision += 1
        End If
    End Sub

    Private Shared Function BuildCellKey(rowKey As String, columnKey As String) As String
        ' Joins the row and column keys with a single separator character; Nothing becomes empty,
        ' and TrySplitCellKey splits at the first occurrence.
        Return If(rowKey, String.Empty) & ChrW(30) & If(columnKey, String.Empty)
    End Function

    Private Shared Function TrySplitCellKey(cellKey As String, ByRef rowKey As String, ByRef columnKey As String) As Boolean
        rowKey = String.Empty
        columnKey = String.Empty

        Dim value As String = If(cellKey, String.Empty)
        Dim separatorIndex = value.IndexOf(ChrW(30))
        If separatorIndex < 0 Then Return False

        rowKey = value.Substring(0, separatorIndex)
        columnKey = value.Substring(separatorIndex + 1)
        ' A key with either half empty counts as a failed split.
        Return rowKey.Length > 0 AndAlso columnKey.Length > 0
    End Function

    Private Shared Function Inset(rect As SKRect, amount As Single) As SKRect
        Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
    End Function

    Private Shared Function InsetHorizontal(rect As SKRect, amount As Single) As SKRect
        Return New SKRect(rect.Left + amount, rect.Top, rect.Right - amount, rect.Bottom)
    End Function

    Private Shared Sub DrawVerticalDivider(canvas As SKCanvas, rect As SKRect, dpi As Single, accent As SKColor)
        Using dividerStroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(34)}
            ' Draws a divider on the left edge of each rect, shortened by 6 px scaled by DPI at
            ' both ends.
            canvas.DrawLine(rect.Left, rect.Top + 6.0F * dpi, rect.Left, rect.Bottom - 6.0F * dpi, dividerStroke)
        End Using
    End Sub

    Private Sub RaisePivotTableChangedSafe()
        ' Optional event handlers belong to the application, not the control
        ' rendering contract, so listener faults must not break table mutation.
        Try
            RaiseEvent PivotTableChanged(Me, EventArgs.Empty)
        Catch exception As Exception
            Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(exception, "DRAVOLIOPivotTable.PivotTableChanged", "RaisePivotTableChangedSafe")
        End Try
    End Sub

    Private Sub RaiseSelectedCellChangedSafe()
        ' Optional selection listeners must not interrupt pivot key handling,
        ' pointer selection, or render-driven recovery paths.
        Try
            RaiseEvent SelectedCellChanged(Me, EventArgs.Empty)
        Catch exception As Exception
            Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(exception, "DRAVOLIOPivotTable.SelectedCellChanged", "RaiseSelectedCellChangedSafe")
        End Try
    End Sub

End Class

End Namespace
