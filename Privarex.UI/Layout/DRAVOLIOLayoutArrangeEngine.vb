Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Arrange half of one layout pass: gives every node its logical rectangle and builds one
    ''' layout slot per visible control, numbering them in placement order.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutArrangeEngine

        ''' <summary>
        ''' The measure engine is shared with the arrange pass; it supplies child sizes, control
        ''' size resolution and the diagnostics context.
        ''' </summary>
        Private ReadOnly _measure As DRAVOLIOLayoutMeasureEngine
        ''' <summary>
        ''' Keying by control is what lets ArrangeControl detect a control that appears twice in one
        ''' tree.
        ''' </summary>
        Private ReadOnly _slots As New Dictionary(Of Controls.DRAVOLIOControlBase, DRAVOLIOLayoutSlot)()
        ''' <summary>
        ''' This is the next navigation number to hand out; it rises by one per new slot, so slots
        ''' are numbered in the depth-first order in which Arrange reaches controls.
        ''' </summary>
        Private _navigationOrder As Integer

        Friend Sub New(measureEngine As DRAVOLIOLayoutMeasureEngine)
            ' Every arrange step relies on the measure engine, so a missing one fails at
            ' construction rather than partway through a pass.
            If measureEngine Is Nothing Then Throw New ArgumentNullException(NameOf(measureEngine))
            _measure = measureEngine
        End Sub

        ''' <summary>
        ''' Exposes the live dictionary, so callers see the slots built so far.
        ''' </summary>
        Friend ReadOnly Property Slots As IDictionary(Of Controls.DRAVOLIOControlBase, DRAVOLIOLayoutSlot)
            Get
                Return _slots
            End Get
        End Property

        Friend Sub Arrange(node As DRAVOLIOLayoutNode, bounds As SKRect)
            ' Collapsed nodes get no rectangle and no slot, and their controls take no navigation
            ' number.
            If node Is Nothing OrElse DRAVOLIOLayoutMeasureEngine.IsCollapsed(node) Then Return

            ' Controls are leaves: they take the whole given rectangle and never reach the
            ' container logic below.
            If node.IsControl Then
                ArrangeControl(node, bounds)
                Return
            End If

            ' Padding is removed before any container logic runs; an empty remainder leaves every
            ' descendant unplaced.
            Dim content As SKRect = DRAVOLIOLayoutInset.ApplyInside(bounds, node.Padding)
            If content.IsEmpty Then Return

            Select Case node.Kind
                Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Flow
                    ArrangeFlow(node, content)
                Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Grid
                    ArrangeGrid(node, content)
                Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.TileGrid
                    ArrangeTileGrid(node, content)
                Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.SplitPane
                    ArrangeSplitPane(node, content)
                ' Page, Section, Stack and any other kind fall back to linear stacking by
                ' orientation.
                Case Else
                    ' Example: content 1000 wide with MaxContentWidth 600 gives left = Left + 200
                    ' and a centred column 600 wide; a MaxContentWidth of 0 or less disables the
                    ' cap.
                    If node.Kind = DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Page AndAlso node.MaxContentWidth > 0.0F AndAlso content.Width > node.MaxContentWidth Then
                        Dim left As Single = content.Left + (content.Width - node.MaxContentWidth) / 2.0F
                        content = New SKRect(left, content.Top, left + node.MaxContentWidth, content.Bottom)
                    End If
                    If node.Orientation = DRAVOLIOLayoutOrientation.Horizontal Then
                        ArrangeHorizontal(node, content)
                    Else
                        ArrangeVertical(node, content)
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' The control fills the given rectangle minus its margin. A control placed twice in one
        ''' pass keeps its first slot and records an error.
        ''' </summary>
        Private Sub ArrangeControl(node As DRAVOLIOLayoutNode, bounds As SKRect)
            ' For a control node, Padding holds its margin (the builder's Item stores margin
            ' there), so the slot rectangle sits inside that margin.
            Dim rect As SKRect = DRAVOLIOLayoutInset.ApplyInside(bounds, node.Padding)
            ' The first placement wins; a duplicate gets neither a slot nor a navigation number.
            If _slots.ContainsKey(node.Control) Then
                If _measure.Context.Diagnostics IsNot Nothing Then
                    _measure.Context.Diagnostics.AddError("DRAVOLIOLayout.DuplicateControl",
                                                          "The same control was placed more than once in one layout.",
                                                          "Type=" & node.Control.GetType().Name)
                End If
                Return
            End If
            ' The control's size is resolved against the slot's own size, after the margin has
            ' been removed.
            Dim result As DRAVOLIOSizeResult = _measure.ResolveControlSize(node, New SKSize(rect.Width, rect.Height))
            _slots(node.Control) = DRAVOLIOLayoutSlotFactory.CreateForResolvedSize(node.Control, rect, result, _navigationOrder)
            _navigationOrder += 1
        End Sub

        Private Sub ArrangeVertical(node As DRAVOLIOLayoutNode, content As SKRect)
            Dim children As List(Of DRAVOLIOLayoutNode) = DRAVOLIOLayoutMeasureEngine.VisibleChildren(node)
            If children.Count = 0 Then Return
            ' Children are measured at the content width but with unbounded height, so each
            ' reports its natural height.
            Dim sizes As SKSize() = _measure.MeasureChildren(children, New SKSize(content.Width, Single.PositiveInfinity), node.GroupSizingMode)
            ' Example: heights 40, 60 and 20 with spacing 10 give a total of 140; in content 200
            ' high with Center alignment, the first child starts 30 below the top. With infinite
            ' height the spare is infinite, and MainOffset returns 0.
            Dim total As Single = sizes.Sum(Function(s) s.Height) + node.Spacing * (sizes.Length - 1)
            Dim y As Single = content.Top + MainOffset(content.Height - total, node.MainAlignment)
            For i As Integer = 0 To children.Count - 1
                Dim x As Single
                Dim width As Single
                ' The cross axis here is width; x and width come back through the ByRef outputs of
                ' Place.
                Place(content.Left, content.Width, sizes(i).Width, EffectiveCrossAlignment(node, children(i), True), x, width)
                Arrange(children(i), New SKRect(x, y, x + width, y + sizes(i).Height))
                y += sizes(i).Height + node.Spacing
            Next
        End Sub

        ''' <summary>
        ''' Children too wide for the row shrink in proportion; spare width goes first to
        ''' FillWidth controls (when the group is not equal-sized), the rest is placed by the main
        ''' alignment.
        ''' </summary>
        Private Sub ArrangeHorizontal(node As DRAVOLIOLayoutNode, content As SKRect)
            Dim children As List(Of DRAVOLIOLayoutNode) = DRAVOLIOLayoutMeasureEngine.VisibleChildren(node)
            If children.Count = 0 Then Return
            ' Height is the bounded axis here; width is left unbounded so each child reports its
            ' natural width before shrinking or growing.
            Dim sizes As SKSize() = _measure.MeasureChildren(children, New SKSize(Single.PositiveInfinity, content.Height), node.GroupSizingMode)
            Dim widths As Single() = sizes.Select(Function(s) s.Width).ToArray()
            Dim gaps As Single = node.Spacing * (children.Count - 1)
            Dim sum As Single = widths.Sum()
            Dim free As Single = content.Width - gaps - sum

            ' Example: content 300, spacing 10, three children 120 wide: gaps 20, sum 360, free
            ' −80; a factor of 280/360 ≈ 0.78 makes each about 93.3 wide. The sum > 0 test avoids
            ' dividing by zero.
            If free < 0.0F AndAlso sum > 0.0F Then
                Dim factor As Single = Math.Max(0.0F, content.Width - gaps) / sum
                For i As Integer = 0 To widths.Length - 1
                    widths(i) *= factor
                Next
                free = 0.0F
            ElseIf free > 0.0F AndAlso node.GroupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic Then
                Dim fillers As List(Of Integer) = Enumerable.Range(0, children.Count).Where(Function(i) IsFillWidthControl(children(i))).ToList()
                If fillers.Count > 0 Then
                    For Each i As Integer In fillers
                        widths(i) += free / fillers.Count
                    Next
                    free = 0.0F
                End If
            End If

            ' After shrinking or filling, free is 0 and the row starts at the left edge; only
            ' spare width that no filler took is shifted by the main alignment.
            Dim x As Single = content.Left + MainOffset(free, node.MainAlignment)
            For i As Integer = 0 To children.Count - 1
                Dim y As Single
                Dim height As Single
                ' Height comes from Place, while width comes from the adjusted widths array, so
                ' cross alignment uses the measured height and ignores any shrinking.
                Place(content.Top, content.Height, sizes(i).Height, EffectiveCrossAlignment(node, children(i), False), y, height)
                Arrange(children(i), New SKRect(x, y, x + widths(i), y + height))
                x += widths(i) + node.Spacing
            Next
        End Sub

        Private Sub ArrangeFlow(node As DRAVOLIOLayoutNode, content As SKRect)
            Dim children As List(Of DRAVOLIOLayoutNode) = DRAVOLIOLayoutMeasureEngine.VisibleChildren(node)
            If children.Count = 0 Then Return
            Dim sizes As SKSize() = _measure.MeasureChildren(children, New SKSize(content.Width, Single.PositiveInfinity), node.GroupSizingMode)
            Dim y As Single = content.Top
            ' Row breaking comes from the measure engine using the same sizes, width and spacing,
            ' so arrange splits rows the way measure counted them.
            For Each row As List(Of Integer) In DRAVOLIOLayoutMeasureEngine.BuildFlowRows(sizes, content.Width, node.Spacing)
                ' Each row is as tall as its tallest child; shorter children are placed within
                ' that height by their cross alignment.
                Dim rowHeight As Single = row.Max(Function(i) sizes(i).Height)
                Dim x As Single = content.Left
                For Each i As Integer In row
                    ' Capping at the content width keeps a single over-wide child from running
                    ' past the right edge; the next x advances by the capped width.
                    Dim width As Single = Math.Min(sizes(i).Width, content.Width)
                    Dim top As Single
                    Dim height As Single
                    Place(y, rowHeight, sizes(i).Height, EffectiveCrossAlignment(node, children(i), False), top, height)
                    Arrange(children(i), New SKRect(x, top, x + width, top + height))
                    x += width + node.Spacing
                Next
                y += rowHeight + node.Spacing
            Next
        End Sub

        Private Sub ArrangeGrid(node As DRAVOLIOLayoutNode, content As SKRect)
            Dim children As List(Of DRAVOLIOLayoutNode) = DRAVOLIOLayoutMeasureEngine.VisibleChildren(node)
            If children.Count = 0 Then Return
            Dim columns As Integer = node.Columns
            ' Cell width is derived from the content width, column count and spacing; children are
            ' then measured at that width with unbounded height.
            Dim cellWidth As Single = DRAVOLIOLayoutMeasureEngine.ResolveCellWidth(content.Width, columns, node.Spacing)
            Dim sizes As SKSize() = _measure.MeasureChildren(children, New SKSize(cellWidth, Single.PositiveInfinity), node.GroupSizingMode)
            Dim rowHeights As List(Of Single) = DRAVOLIOLayoutMeasureEngine.ResolveGridRowHeights(sizes, columns)
            Dim y As Single = content.Top
            For i As Integer = 0 To children.Count - 1
                ' Example: with 3 columns, index 5 is row 1, column 2; by then y has already moved
                ' down, at index 3, by row 0's height plus spacing.
                Dim row As Integer = i \ columns
                Dim column As Integer = i Mod columns
                If column = 0 AndAlso row > 0 Then y += rowHeights(row - 1) + node.Spacing
                Dim cellLeft As Single = content.Left + column * (cellWidth + node.Spacing)
                Dim x As Single
                Dim width As Single
                Dim top As Single
                Dim height As Single
                ' One alignment serves both axes, so Center centres a child in its cell both
                ' horizontally and vertically.
                Dim alignment As DRAVOLIOLayoutCrossAlignment = EffectiveCrossAlignment(node, children(i), True)
                Place(cellLeft, cellWidth, sizes(i).Width, alignment, x, width)
                Place(y, rowHeights(row), sizes(i).Height, alignment, top, height)
                Arrange(children(i), New SKRect(x, top, x + width, top + height))
            Next
        End Sub

        ''' <summary>
        ''' Tiles shrink to fit when the minimum column count is wider than the content; each row
        ''' is offset by the main alignment.
        ''' </summary>
        Private Sub ArrangeTileGrid(node As DRAVOLIOLayoutNode, content As SKRect)
            Dim children As List(Of DRAVOLIOLayoutNode) = DRAVOLIOLayoutMeasureEngine.VisibleChildren(node)
            If children.Count = 0 Then Return
            ' Every tile gets this one size, whatever each child would measure on its own.
            Dim tile As SKSize = _measure.ResolveTileSize(node, children)
            Dim columns As Integer = DRAVOLIOLayoutMeasureEngine.ResolveTileColumns(node, content.Width, tile.Width, children.Count)
            Dim tileWidth As Single = tile.Width
            ' Example: tiles 100 wide in 3 columns with spacing 10 need 320; in 300 of content the
            ' width is recomputed from the cell formula. The tile height is left unchanged.
            If tileWidth * columns + node.Spacing * (columns - 1) > content.Width Then
                tileWidth = DRAVOLIOLayoutMeasureEngine.ResolveCellWidth(content.Width, columns, node.Spacing)
            End If
            For i As Integer = 0 To children.Count - 1
                Dim row As Integer = i \ columns
                Dim column As Integer = i Mod columns
                ' Only the last row can be short: with 7 tiles in 3 columns, row 2 holds 1 tile,
                ' so its row width is a single tile and the main alignment positions that tile
                ' alone.
                Dim rowCount As Integer = Math.Min(columns, children.Count - row * columns)
                Dim rowWidth As Single = tileWidth * rowCount + node.Spacing * (rowCount - 1)
                ' Each row is aligned on its own, so a short last row is not pinned to the left
                ' edge unless the alignment is Start.
                Dim x As Single = content.Left + MainOffset(content.Width - rowWidth, node.MainAlignment) + column * (tileWidth + node.Spacing)
                Dim y As Single = content.Top + row * (tile.Height + node.Spacing)
                Arrange(children(i), New SKRect(x, y, x + tileWidth, y + tile.Height))
            Next
        End Sub

        Private Sub ArrangeSplitPane(node As DRAVOLIOLayoutNode, content As SKRect)
            Dim children As List(Of DRAVOLIOLayoutNode) = DRAVOLIOLayoutMeasureEngine.VisibleChildren(node)
            If children.Count = 0 Then Return
            ' A lone visible pane takes the whole content; a third or later child is never
            ' arranged.
            If children.Count = 1 Then
                Arrange(children(0), content)
                Return
            End If
            ' The measure engine decides from the content width whether the panes sit side by side
            ' or stack.
            If DRAVOLIOLayoutMeasureEngine.IsSideBySide(node, content.Width) Then
                Dim primaryWidth As Single = _measure.ResolvePrimaryWidth(node, children(0), content.Width)
                Dim height As Single = content.Height
                ' With unbounded height both panes still need one finite height, so the whole
                ' split node is measured and its vertical padding removed, because content was
                ' already inset by that padding.
                If Single.IsInfinity(height) Then height = _measure.Measure(node, New SKSize(content.Width, Single.PositiveInfinity)).Height - node.Padding.Vertical
                Arrange(children(0), New SKRect(content.Left, content.Top, content.Left + primaryWidth, content.Top + height))
                ' The secondary pane takes everything to the right of the primary pane and the
                ' gap.
                Arrange(children(1), New SKRect(content.Left + primaryWidth + node.Spacing, content.Top, content.Right, content.Top + height))
                Return
            End If
            ' Stacked panes each get the full width and their own measured height; the second
            ' starts one spacing below the first.
            Dim first As SKSize = _measure.Measure(children(0), New SKSize(content.Width, Single.PositiveInfinity))
            Dim second As SKSize = _measure.Measure(children(1), New SKSize(content.Width, Single.PositiveInfinity))
            Arrange(children(0), New SKRect(content.Left, content.Top, content.Right, content.Top + first.Height))
            Dim secondTop As Single = content.Top + first.Height + node.Spacing
            Arrange(children(1), New SKRect(content.Left, secondTop, content.Right, secondTop + second.Height))
        End Sub

        ''' <summary>
        ''' A control's own Stretch defers to a container alignment that is not Stretch; any other
        ''' control alignment wins. A FillWidth control always stretches across a column's width.
        ''' Nested containers take the container alignment.
        ''' </summary>
        Private Shared Function EffectiveCrossAlignment(parent As DRAVOLIOLayoutNode, child As DRAVOLIOLayoutNode, crossIsWidth As Boolean) As DRAVOLIOLayoutCrossAlignment
            ' Nested containers ignore their own cross alignment here and follow the parent's.
            If Not child.IsControl Then Return parent.CrossAlignment
            ' This holds only when the cross axis is width (vertical stacks and grids); in
            ' horizontal stacks and flows a FillWidth control keeps its normal alignment.
            If crossIsWidth AndAlso IsFillWidthControl(child) Then Return DRAVOLIOLayoutCrossAlignment.Stretch
            ' Example: a control set to Stretch inside a Center container is centred; a control
            ' set to End goes to the end in any container.
            If child.CrossAlignment = DRAVOLIOLayoutCrossAlignment.Stretch AndAlso parent.CrossAlignment <> DRAVOLIOLayoutCrossAlignment.Stretch Then Return parent.CrossAlignment
            Return child.CrossAlignment
        End Function

        Private Shared Function IsFillWidthControl(node As DRAVOLIOLayoutNode) As Boolean
            ' Normalizing first checks the intent in the same form the registry hands to a
            ' control's contract.
            Return node.IsControl AndAlso DRAVOLIOSize.Normalize(node.ResolveSizeIntent()).Kind = DRAVOLIOSizeIntentKind.FillWidth
        End Function

        ''' <summary>
        ''' Start, length of a desired length within a track: Stretch takes the whole track (the
        ''' desired length when the track is infinite), the others keep the desired length capped
        ''' to the track.
        ''' </summary>
        Private Shared Sub Place(trackStart As Single, trackLength As Single, desired As Single, alignment As DRAVOLIOLayoutCrossAlignment, ByRef start As Single, ByRef length As Single)
            ' A child cannot be stretched across or centred in an infinite track, so it keeps its
            ' desired length at the track start.
            If Single.IsInfinity(trackLength) Then
                start = trackStart
                length = desired
                Return
            End If
            If alignment = DRAVOLIOLayoutCrossAlignment.Stretch Then
                start = trackStart
                length = trackLength
                Return
            End If
            ' Example: a track starting at 0 with length 100 and a desired length of 40: Center
            ' gives start 30, End gives 60, and Start or any other alignment gives 0. A desired
            ' length of 150 is cut to 100.
            length = Math.Min(desired, trackLength)
            Select Case alignment
                Case DRAVOLIOLayoutCrossAlignment.Center : start = trackStart + (trackLength - length) / 2.0F
                Case DRAVOLIOLayoutCrossAlignment.End : start = trackStart + trackLength - length
                Case Else : start = trackStart
            End Select
        End Sub

        ''' <summary>
        ''' The share of spare main-axis length before the first child; none when there is no
        ''' spare length or it is infinite.
        ''' </summary>
        Private Shared Function MainOffset(spare As Single, alignment As DRAVOLIOLayoutMainAlignment) As Single
            ' NaN, infinite or negative spare (overflowing children) all give 0, so an overflowing
            ' row starts at the leading edge instead of being pulled before it.
            If Single.IsNaN(spare) OrElse Single.IsInfinity(spare) OrElse spare <= 0.0F Then Return 0.0F
            Select Case alignment
                Case DRAVOLIOLayoutMainAlignment.Center : Return spare / 2.0F
                Case DRAVOLIOLayoutMainAlignment.End : Return spare
                Case Else : Return 0.0F
            End Select
        End Function

    End Class

End Namespace
