' Virtualizes a tile grid by treating each row of tiles as one item on a vertical linear
' coordinator, so only row bands are windowed and item indices come from row and column
' arithmetic. PrepareGridPlan is the per-pass entry point. It configures the row coordinator from
' the item and column counts and builds an environment stamp whose item revision mixes the
' caller's revisions with the column and item counts. It clears measurements when the environment
' or any remembered input has changed, then computes the plan. ResolveGridHitIndex and
' CreateScrollToItemRequest convert between pixels, rows and item indices using the same column
' arithmetic, and the shared row helpers give each row's item range.
Option Strict On
Option Explicit On

Imports System
Imports System.Linq

Imports SkiaSharp

Imports Privarex.UI.Theming

Namespace Virtualization

    ''' <summary>
    ''' Shared row-band virtualization state for tile-grid scroll views.
    ''' The controller works in row space; callers own cell geometry and selection behavior.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTileGridVirtualizationConsumerCoordinator

        ''' <summary>
        ''' Row-space coordinator: its item count is the number of rows and its item extent is the
        ''' height of one row.
        ''' </summary>
        Private ReadOnly _rows As New DRAVOLIOLinearVirtualizationConsumerCoordinator()
        ''' <summary>
        ''' Inputs of the last reset, compared by ShouldReset; the -1 values are only placeholders,
        ''' since _hasBaseline forces the first call to reset regardless.
        ''' </summary>
        Private _lastItemCollectionRevision As Integer = -1
        Private _lastLayoutRevision As Integer = -1
        Private _lastColumnCount As Integer = -1
        Private _lastItemCount As Integer = -1
        Private _lastRowExtentPx As Single = -1.0F
        Private _hasBaseline As Boolean = False
        ''' <summary>
        ''' Set by each ResolveGridHitIndex call; records when the row came from the uniform-height
        ''' fallback instead of the controller.
        ''' </summary>
        Private _lastHitTestFallbackDiagnostic As DRAVOLIOVirtualizationHitTestFallbackDiagnostic =
            DRAVOLIOVirtualizationHitTestFallbackDiagnostic.None

        Friend ReadOnly Property LastPlan() As DRAVOLIOVirtualizationRealizationPlan
            Get
                Return _rows.LastPlan
            End Get
        End Property

        Friend ReadOnly Property DiagnosticsSnapshot() As DRAVOLIOVirtualizationDiagnosticsSnapshot
            Get
                Return _rows.DiagnosticsSnapshot
            End Get
        End Property

        Friend ReadOnly Property LastHitTestFallbackDiagnostic() As DRAVOLIOVirtualizationHitTestFallbackDiagnostic
            Get
                Return If(_lastHitTestFallbackDiagnostic, DRAVOLIOVirtualizationHitTestFallbackDiagnostic.None)
            End Get
        End Property

        ''' <summary>
        ''' Inputs are clamped first, to at least one column and a row extent of at least 1 px. Rows
        ''' are the ceiling of items over columns: 10 items in 4 columns gives 3 rows of rowExtentPx
        ''' each, with 2 rows of overscan.
        ''' </summary>
        Friend Function PrepareGridPlan(
            ctx As DRAVOLIOThemeContext,
            itemCount As Integer,
            columnCount As Integer,
            rowExtentPx As Single,
            viewportRectPx As SKRect,
            viewportOffsetPx As Single,
            itemCollectionRevision As Integer,
            layoutRevision As Integer
        ) As DRAVOLIOVirtualizationRealizationPlan
            Dim safeItemCount As Integer = Math.Max(0, itemCount)
            Dim safeColumnCount As Integer = Math.Max(1, columnCount)
            Dim safeRowExtent As Single =
                Math.Max(1.0F, DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(rowExtentPx))
            Dim rowCount As Integer = ResolveRowCount(safeItemCount, safeColumnCount)

            ' Called on every pass; the coordinator rebuilds its controller only when the row
            ' count, row extent or these fixed options differ from last time.
            _rows.Configure(
                rowCount,
                safeRowExtent,
                overscanItemCount:=2,
                axis:=DRAVOLIOVirtualizationAxis.Vertical,
                extentStrategy:=DRAVOLIOVirtualizationExtentStrategy.TileGridMeasuredCells)

            ' Column and item counts are folded into the item revision, so a reflow changes the
            ' stamp even when the caller's revisions stay the same.
            Dim combinedRevision As Integer =
                CombineRevisions(itemCollectionRevision, layoutRevision, safeColumnCount, safeItemCount)
            Dim stamp As DRAVOLIOVirtualizationEnvironmentStamp =
                DRAVOLIOLinearVirtualizationConsumerCoordinator.CreateEnvironmentStamp(
                    ctx,
                    combinedRevision,
                    DRAVOLIOLinearVirtualizationConsumerCoordinator.ResolveControlSizeRevision(
                        viewportRectPx.Width,
                        viewportRectPx.Height),
                    viewportRectPx.Height)

            ' Must run before ShouldReset, which treats an invalidating decision as a reason to
            ' reset.
            Dim decision As DRAVOLIOVirtualizationInvalidationDecision = _rows.EvaluateEnvironment(stamp)
            If ShouldReset(
                decision,
                itemCollectionRevision,
                layoutRevision,
                safeColumnCount,
                safeItemCount,
                safeRowExtent) Then
                ' Invalidates explicitly only when auto-invalidation has not already done so, so
                ' measurements are cleared once per reset.
                If decision Is Nothing OrElse Not decision.Invalidated Then
                    _rows.InvalidateMeasurements(DRAVOLIOVirtualizationInvalidationReason.ItemExtentChanged)
                End If
                ' Stores this pass's inputs as the baseline for the next comparison.
                _lastItemCollectionRevision = itemCollectionRevision
                _lastLayoutRevision = layoutRevision
                _lastColumnCount = safeColumnCount
                _lastItemCount = safeItemCount
                _lastRowExtentPx = safeRowExtent
                _hasBaseline = True
            End If

            ' Negative scroll offsets and viewport heights are clamped to zero before the plan is
            ' computed.
            Return _rows.UpdateViewport(
                Math.Max(0.0F, viewportOffsetPx),
                Math.Max(0.0F, viewportRectPx.Height))
        End Function

        Friend Function ResolveGridTotalExtentPx() As Single
            Return _rows.ResolveTotalExtent()
        End Function

        ''' <summary>
        ''' Returns the item under a point, or -1. The column is the horizontal distance from the
        ''' grid's left edge divided by the column step, and the row comes from the row coordinator.
        ''' For example, x 250 with grid left 10 and step 80 gives column 3; in a 4-column grid, row
        ''' 8 then gives item 8 * 4 + 3 = 35.
        ''' </summary>
        Friend Function ResolveGridHitIndex(
            ptPx As SKPoint,
            viewportRectPx As SKRect,
            gridLeftPx As Single,
            gridTopPx As Single,
            columnStepPx As Single,
            rowExtentPx As Single,
            viewportOffsetPx As Single,
            columnCount As Integer,
            itemCount As Integer
        ) As Integer
            ' Cleared on every call so the diagnostic describes only the latest hit test.
            _lastHitTestFallbackDiagnostic = DRAVOLIOVirtualizationHitTestFallbackDiagnostic.None

            If itemCount <= 0 Then
                Return -1
            End If

            If viewportRectPx.IsEmpty OrElse
               viewportRectPx.Width <= 0.0F OrElse
               viewportRectPx.Height <= 0.0F OrElse
               Not viewportRectPx.Contains(ptPx.X, ptPx.Y) Then
                Return -1
            End If

            Dim safeColumnCount As Integer = Math.Max(1, columnCount)
            Dim safeColumnStep As Single =
                Math.Max(1.0F, DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(columnStepPx))
            Dim safeRowExtent As Single =
                Math.Max(1.0F, DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(rowExtentPx))

            Dim pointerX As Single = ptPx.X - gridLeftPx
            If pointerX < 0.0F Then
                Return -1
            End If

            ' A point past the last column is rejected, not wrapped into the next row.
            Dim columnIndex As Integer = CInt(Math.Floor(pointerX / safeColumnStep))
            If columnIndex < 0 OrElse columnIndex >= safeColumnCount Then
                Return -1
            End If

            ' The viewport bottom bounds the accepted y range.
            Dim rowIndex As Integer = _rows.ResolveIndexAtPointY(
                ptPx.Y,
                gridTopPx,
                viewportRectPx.Bottom,
                viewportOffsetPx)

            ' Controller miss: the row is computed from uniform row heights instead. Offset 300,
            ' grid top 30, y 130 and row extent 50 give floor(400 / 50) = 8, and the fallback is
            ' recorded in the diagnostic.
            If rowIndex < 0 Then
                rowIndex = CInt(Math.Floor(
                    (viewportOffsetPx + Math.Max(0.0F, ptPx.Y - gridTopPx)) / safeRowExtent))
                _lastHitTestFallbackDiagnostic =
                    DRAVOLIOVirtualizationHitTestFallbackDiagnostic.CreateControllerMissFallback(
                        rowIndex,
                        safeRowExtent,
                        viewportOffsetPx,
                        True)
            End If

            If rowIndex < 0 Then
                Return -1
            End If

            ' Row-major index; the bound check rejects empty cells in a partly filled last row and
            ' fallback rows past the end.
            Dim itemIndex As Integer = rowIndex * safeColumnCount + columnIndex
            If itemIndex < 0 OrElse itemIndex >= itemCount Then
                Return -1
            End If

            Return itemIndex
        End Function

        ''' <summary>
        ''' Scrolls to the row that holds the item: item 10 in 4 columns is row 10 \ 4 = 2, and
        ''' negative items map to row 0.
        ''' </summary>
        Friend Function CreateScrollToItemRequest(
            itemIndex As Integer,
            columnCount As Integer,
            viewportOffsetPx As Single,
            viewportExtentPx As Single,
            Optional alignment As DRAVOLIOVirtualizationAlignment = DRAVOLIOVirtualizationAlignment.Nearest
        ) As DRAVOLIOVirtualizationScrollRequest
            Dim safeColumnCount As Integer = Math.Max(1, columnCount)
            Dim rowIndex As Integer = Math.Max(0, itemIndex) \ safeColumnCount
            Return _rows.CreateScrollToIndexRequest(rowIndex, viewportOffsetPx, viewportExtentPx, alignment)
        End Function

        ''' <summary>
        ''' Ceiling division: zero items gives zero rows and fewer than one column counts as one, so
        ''' 10 items in 4 columns gives 3 rows.
        ''' </summary>
        Friend Shared Function ResolveRowCount(itemCount As Integer, columnCount As Integer) As Integer
            Dim safeItemCount As Integer = Math.Max(0, itemCount)
            If safeItemCount = 0 Then
                Return 0
            End If

            Dim safeColumnCount As Integer = Math.Max(1, columnCount)
            Return CInt(Math.Ceiling(CDbl(safeItemCount) / CDbl(safeColumnCount)))
        End Function

        ''' <summary>
        ''' Negative rows clamp to 0; row 2 with 4 columns starts at item 8.
        ''' </summary>
        Friend Shared Function ResolveFirstItemIndexForRow(
            rowIndex As Integer,
            columnCount As Integer
        ) As Integer
            Return Math.Max(0, rowIndex) * Math.Max(1, columnCount)
        End Function

        ''' <summary>
        ''' The last row may be short: with 10 items and 4 columns, row 2 spans 8..9, while row 3
        ''' would start at 12, past the end, and returns -1.
        ''' </summary>
        Friend Shared Function ResolveLastItemIndexForRow(
            rowIndex As Integer,
            columnCount As Integer,
            itemCount As Integer
        ) As Integer
            If itemCount <= 0 Then
                Return -1
            End If

            Dim firstItemIndex As Integer = ResolveFirstItemIndexForRow(rowIndex, columnCount)
            If firstItemIndex >= itemCount Then
                Return -1
            End If

            Return Math.Min(itemCount - 1, firstItemIndex + Math.Max(1, columnCount) - 1)
        End Function

        ''' <summary>
        ''' The first call always resets; after that, an invalidating decision or any changed input,
        ''' including a row extent that moved by 0.001 px or more, triggers a reset.
        ''' </summary>
        Private Function ShouldReset(
            decision As DRAVOLIOVirtualizationInvalidationDecision,
            itemCollectionRevision As Integer,
            layoutRevision As Integer,
            columnCount As Integer,
            itemCount As Integer,
            rowExtentPx As Single
        ) As Boolean
            If Not _hasBaseline Then
                Return True
            End If

            If decision IsNot Nothing AndAlso decision.Invalidated Then
                Return True
            End If

            If _lastItemCollectionRevision <> itemCollectionRevision Then
                Return True
            End If

            If _lastLayoutRevision <> layoutRevision Then
                Return True
            End If

            If _lastColumnCount <> columnCount Then
                Return True
            End If

            If _lastItemCount <> itemCount Then
                Return True
            End If

            If Math.Abs(_lastRowExtentPx - rowExtentPx) >= 0.001F Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Hash-style mixing with multiplier 31: each step XORs in one clamped value and masks to
        ''' 31 bits, so the running value stays non-negative and the final CInt cannot overflow. For
        ''' example, revisions 0 and 0 with one column and zero items give 21240952.
        ''' </summary>
        Private Shared Function CombineRevisions(
            itemRevision As Integer,
            layoutRevision As Integer,
            columnCount As Integer,
            itemCount As Integer
        ) As Integer
            Return CInt(((((((((((((23L * 31L) Xor Math.Max(0, itemRevision)) And &H7FFFFFFFL) * 31L) Xor Math.Max(0, layoutRevision)) And &H7FFFFFFFL) * 31L) Xor Math.Max(1, columnCount)) And &H7FFFFFFFL) * 31L) Xor Math.Max(0, itemCount)) And &H7FFFFFFFL))
        End Function

    End Class

End Namespace
