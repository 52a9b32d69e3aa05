' Adapts the grid's row metrics to a vertical virtualized-items controller. Each public call
' cleans the row count, clamping negatives to zero, and the row extent, falling back to 32 px. It
' then calls EnsureController before delegating to the controller. The controller is rebuilt only
' when the count or extent changes. A rebuild replaces the old instance, so any state it held,
' including the count CreatedLeaseCount reports, starts over from the new one.
Namespace Components

    Friend NotInheritable Class DRAVOLIODataGridVirtualizationCoordinator
        ''' <summary>
        ''' The overscan count passed to every controller this class creates.
        ''' </summary>
        Private Const DefaultOverscanItemCount As Integer = 3
        Private _controller As Privarex.UI.Virtualization.DRAVOLIOVirtualizedItemsController
        ''' <summary>
        ''' Both -1 sentinels cannot match cleaned input, and a null controller also forces the
        ''' first build.
        ''' </summary>
        Private _itemCount As Integer = -1
        Private _rowExtentPx As Single = -1F

        ''' <summary>
        ''' Offset and extent go through NormalizeNonNegative before being wrapped in the viewport
        ''' the controller plans against.
        ''' </summary>
        Friend Function Update(rowCount As Integer, rowExtentPx As Single, viewportOffsetPx As Single, viewportExtentPx As Single) As Privarex.UI.Virtualization.DRAVOLIOVirtualizationRealizationPlan
            Dim safeRowCount As Integer = Math.Max(0, rowCount)
            Dim safeRowExtentPx As Single = ResolveRowExtent(rowExtentPx)
            Dim safeViewportExtentPx As Single = Privarex.UI.Virtualization.DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(viewportExtentPx)
            Dim safeViewportOffsetPx As Single = Privarex.UI.Virtualization.DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(viewportOffsetPx)
            EnsureController(safeRowCount, safeRowExtentPx)
            Return _controller.Update(New Privarex.UI.Virtualization.DRAVOLIOVirtualizationViewport(safeViewportOffsetPx, safeViewportExtentPx))
        End Function

        ''' <summary>
        ''' Unlike Update, the viewport extent here goes through NormalizePositiveOrFallback with
        ''' the row extent as fallback, and the row index reaches the controller unchanged.
        ''' </summary>
        Friend Function CreateScrollToRowRequest(rowIndex As Integer, rowCount As Integer, rowExtentPx As Single, viewportOffsetPx As Single, viewportExtentPx As Single, Optional alignment As Privarex.UI.Virtualization.DRAVOLIOVirtualizationAlignment = Privarex.UI.Virtualization.DRAVOLIOVirtualizationAlignment.Nearest) As Privarex.UI.Virtualization.DRAVOLIOVirtualizationScrollRequest
            Dim safeRowExtentPx As Single = ResolveRowExtent(rowExtentPx)
            EnsureController(Math.Max(0, rowCount), safeRowExtentPx)
            Dim viewport As New Privarex.UI.Virtualization.DRAVOLIOVirtualizationViewport(
                Privarex.UI.Virtualization.DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(viewportOffsetPx),
                Privarex.UI.Virtualization.DRAVOLIOVirtualizationNumericGuard.NormalizePositiveOrFallback(viewportExtentPx, safeRowExtentPx))
            Return _controller.CreateScrollToIndexRequest(rowIndex, viewport, alignment)
        End Function

        Friend Function ResolveTotalExtent(rowCount As Integer, rowExtentPx As Single) As Single
            Dim safeRowExtentPx As Single = ResolveRowExtent(rowExtentPx)
            EnsureController(Math.Max(0, rowCount), safeRowExtentPx)
            Return _controller.TotalExtentPx()
        End Function

        Friend Function ResolveRowOffset(rowIndex As Integer, rowCount As Integer, rowExtentPx As Single) As Single
            Dim safeRowExtentPx As Single = ResolveRowExtent(rowExtentPx)
            EnsureController(Math.Max(0, rowCount), safeRowExtentPx)
            ' The row index is passed unclamped; how out-of-range values are handled is left to
            ' the controller.
            Return _controller.ResolveOffsetForIndex(rowIndex)
        End Function

        Friend Function ResolveRowIndexAtOffset(rowCount As Integer, rowExtentPx As Single, contentOffsetPx As Single) As Integer
            Dim safeRowExtentPx As Single = ResolveRowExtent(rowExtentPx)
            EnsureController(Math.Max(0, rowCount), safeRowExtentPx)
            Return _controller.ResolveIndexAtOffset(contentOffsetPx)
        End Function

        Friend ReadOnly Property CreatedLeaseCount As Integer
            Get
                Return If(_controller Is Nothing, 0, _controller.CreatedLeaseCount)
            End Get
        End Property

        ''' <summary>
        ''' Uses a 0.0001 px tolerance for the extent. On a rebuild the row extent becomes the
        ''' estimate for EstimatedWithMeasuredOverrides on the vertical axis.
        ''' </summary>
        Private Sub EnsureController(rowCount As Integer, rowExtentPx As Single)
            If _controller IsNot Nothing AndAlso _itemCount = rowCount AndAlso Math.Abs(_rowExtentPx - rowExtentPx) < 0.0001F Then
                Return
            End If

            _itemCount = Math.Max(0, rowCount)
            _rowExtentPx = ResolveRowExtent(rowExtentPx)
            _controller = New Privarex.UI.Virtualization.DRAVOLIOVirtualizedItemsController(
                New Privarex.UI.Virtualization.DRAVOLIOVirtualizationOptions(
                    _itemCount,
                    _rowExtentPx,
                    DefaultOverscanItemCount,
                    Privarex.UI.Virtualization.DRAVOLIOVirtualizationAxis.Vertical,
                    Privarex.UI.Virtualization.DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides))
        End Sub

        ''' <summary>
        ''' A 32 px fallback applies whenever the guard rejects the supplied row extent.
        ''' </summary>
        Private Shared Function ResolveRowExtent(rowExtentPx As Single) As Single
            Return Privarex.UI.Virtualization.DRAVOLIOVirtualizationNumericGuard.NormalizePositiveOrFallback(rowExtentPx, 32.0F)
        End Function
    End Class

End Namespace
