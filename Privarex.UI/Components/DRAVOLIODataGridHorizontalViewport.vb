' Keeps the grid's horizontal scroll offset in float pixels on top of an integer ScrollModel.
' Content and viewport widths are rounded up to whole pixels, and target offsets and deltas are
' rounded away from zero, before they reach the model. Update must run whenever the content or
' viewport width changes, because overflow and scroll limits come from the stored widths and the
' model. Each mutating method returns whether the offset or widths moved by more than 0.01 px,
' which lets callers skip work when nothing changed.
Namespace Components

    ''' <summary>Horizontal viewport model for the grid body, independent from column rendering primitives.</summary>
    Friend NotInheritable Class DRAVOLIODataGridHorizontalViewport
        ''' <summary>
        ''' Holds the actual position and its maximum; the properties below read it directly.
        ''' </summary>
        Private ReadOnly _model As New Privarex.UI.Scroll.ScrollModel()
        Private _contentWidthPx As Single
        Private _viewportWidthPx As Single

        Friend ReadOnly Property OffsetPx As Single
            Get
                Return _model.Position
            End Get
        End Property

        Friend ReadOnly Property MaxOffsetPx As Single
            Get
                Return _model.MaxPosition
            End Get
        End Property

        Friend ReadOnly Property ContentWidthPx As Single
            Get
                Return _contentWidthPx
            End Get
        End Property

        Friend ReadOnly Property ViewportWidthPx As Single
            Get
                Return _viewportWidthPx
            End Get
        End Property

        Friend ReadOnly Property HasOverflow As Boolean
            Get
                ' Half-pixel tolerance so rounding noise does not count as overflow.
                ' DRAVOLIODataGridPinnedColumnPolicy uses the same tolerance.
                Return _contentWidthPx > _viewportWidthPx + 0.5F
            End Get
        End Property

        ''' <summary>
        ''' The offset is compared before and after, so any adjustment the model makes to the
        ''' position after the new extents counts as a change.
        ''' </summary>
        Friend Function Update(contentWidthPx As Single, viewportWidthPx As Single) As Boolean
            Dim previousOffsetPx As Single = OffsetPx
            Dim previousContentWidthPx As Single = _contentWidthPx
            Dim previousViewportWidthPx As Single = _viewportWidthPx

            _contentWidthPx = NormalizeNonNegative(contentWidthPx)
            _viewportWidthPx = NormalizeNonNegative(viewportWidthPx)
            _model.Update(ToScrollModelExtent(_contentWidthPx), ToScrollModelExtent(_viewportWidthPx))

            Return Math.Abs(previousOffsetPx - OffsetPx) > 0.01F OrElse
                   Math.Abs(previousContentWidthPx - _contentWidthPx) > 0.01F OrElse
                   Math.Abs(previousViewportWidthPx - _viewportWidthPx) > 0.01F
        End Function

        ''' <summary>
        ''' Deltas within 0.01 px of zero are ignored. Example: at offset 0 a delta of -20 returns
        ''' False because the view is already at the start.
        ''' </summary>
        Friend Function CanScrollBy(deltaPx As Single) As Boolean
            If Not HasOverflow OrElse Single.IsNaN(deltaPx) OrElse Single.IsInfinity(deltaPx) Then Return False
            If deltaPx < -0.01F Then Return OffsetPx > 0.01F
            If deltaPx > 0.01F Then Return OffsetPx < MaxOffsetPx - 0.01F
            Return False
        End Function

        Friend Function ScrollBy(deltaPx As Single) As Boolean
            If Not CanScrollBy(deltaPx) Then Return False

            Dim previousOffsetPx As Single = OffsetPx
            _model.ScrollBy(ToScrollDelta(deltaPx))
            Return Math.Abs(previousOffsetPx - OffsetPx) > 0.01F
        End Function

        ''' <summary>
        ''' There is no overflow check here; the requested offset is rounded and passed to the model
        ''' as it is.
        ''' </summary>
        Friend Function ScrollToOffset(offsetPx As Single) As Boolean
            Dim previousOffsetPx As Single = Me.OffsetPx
            _model.Position = ToScrollDelta(offsetPx)
            Return Math.Abs(previousOffsetPx - Me.OffsetPx) > 0.01F
        End Function

        ''' <summary>
        ''' The arguments are content-space edges. When the range starts before the view, it is
        ''' aligned left. When it ends past the view, it is aligned right but never past its left
        ''' edge. Example with a 300 px viewport at offset 0: 350..500 scrolls to 200, and 400..900
        ''' scrolls to 400 because the range is wider than the view.
        ''' </summary>
        Friend Function EnsureVisible(leftPx As Single, rightPx As Single) As Boolean
            ' Without overflow the view snaps back to the start.
            If Not HasOverflow Then Return ScrollToOffset(0F)
            If rightPx < leftPx Then Return False
            Dim nextOffsetPx As Single = OffsetPx
            If leftPx < OffsetPx Then
                nextOffsetPx = leftPx
            ElseIf rightPx > OffsetPx + _viewportWidthPx Then
                nextOffsetPx = Math.Min(leftPx, rightPx - _viewportWidthPx)
            End If
            Return ScrollToOffset(nextOffsetPx)
        End Function

        Friend Function ScrollToStart() As Boolean
            Return ScrollToOffset(0F)
        End Function

        Friend Function ScrollToEnd() As Boolean
            Return ScrollToOffset(MaxOffsetPx)
        End Function

        Private Shared Function NormalizeNonNegative(value As Single) As Single
            If value <= 0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0F
            Return value
        End Function

        ''' <summary>
        ''' Rounding up keeps fractional content reachable: 640.2 becomes 641. Values at or beyond
        ''' Integer.MaxValue saturate.
        ''' </summary>
        Private Shared Function ToScrollModelExtent(value As Single) As Integer
            Dim safeValue As Single = NormalizeNonNegative(value)
            If safeValue >= Integer.MaxValue Then Return Integer.MaxValue
            Return CInt(Math.Ceiling(CDbl(safeValue)))
        End Function

        ''' <summary>
        ''' Rounds away from zero, so 2.5 becomes 3 and -2.5 becomes -3. NaN and infinities become
        ''' 0, and out-of-range values saturate.
        ''' </summary>
        Private Shared Function ToScrollDelta(value As Single) As Integer
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0
            If value <= Integer.MinValue Then Return Integer.MinValue
            If value >= Integer.MaxValue Then Return Integer.MaxValue
            Return CInt(Math.Round(CDbl(value), MidpointRounding.AwayFromZero))
        End Function
    End Class

End Namespace
