' Draws a horizontal breadcrumb trail of up to 16 text items with SkiaSharp, lets the user pick
' one item by pointer or keyboard, and animates a highlight that slides from the old selection to
' the new one. Layout measurement uses fixed device-independent constants. Render asks a layout
' plan for pixel metrics, builds entries that fit the width (folding the head of the trail into an
' ellipsis entry), draws them left-to-right or right-to-left, and stores each drawn rectangle with
' its item index. Pointer hit testing, the focus ring and the sliding indicator all read those
' stored rectangles, so input follows the most recent render. Every selection change goes through
' one internal setter, which normalizes the index, starts the motion and raises
' SelectedIndexChanged with handler exceptions swallowed.
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Values.DRAVOLIOTypography

Namespace Components
    Public NotInheritable Class DRAVOLIOBreadcrumb
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once, when the type is first used, and shared by every instance.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOBreadcrumb))
        ''' <summary>
        ''' Holds only non-empty normalized texts and never more than 16 of them, because SetItems
        ''' and AddItem both enforce these limits.
        ''' </summary>
        Private ReadOnly _items As New List(Of String)()
        ''' <summary>
        ''' -1 means no selection. Collection changes and the internal setter keep this value in
        ''' range through the path policy's normalization.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        ''' <summary>
        ''' Used as given only for left-to-right rendering. DrawEntries passes it through
        ''' ResolveSeparatorForDirection first, so right-to-left output may show a different glyph.
        ''' </summary>
        Private _separatorText As String = "›"
        ''' <summary>
        ''' Hover and pressed state hold item indices, never entry positions. -1 means none, and the
        ''' ellipsis and placeholder entries can never set them because they carry index -1.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1
        ''' <summary>
        ''' Parallel arrays that DrawEntries rebuilds on every render. Slot i of both arrays
        ''' describes the same drawn entry, and ellipsis or placeholder entries appear with index
        ''' -1.
        ''' </summary>
        Private _lastItemRects() As SKRect = Array.Empty(Of SKRect)()
        Private _lastItemIndices() As Integer = Array.Empty(Of Integer)()
        ''' <summary>
        ''' Saved so that OnKeyDown can map the Left and Right keys to the same visual direction the
        ''' user last saw.
        ''' </summary>
        Private _lastRenderedRtl As Boolean
        Private _lastLayoutPlan As DRAVOLIOBreadcrumbLayoutPlan
        Private _selectionMotionRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' The from and to item indices of the current slide. Progress runs 0 to 1, and 1 means
        ''' settled, which is also the value used when no motion runs.
        ''' </summary>
        Private _selectionMotionFromIndex As Integer = -1
        Private _selectionMotionToIndex As Integer = -1
        Private _selectionMotionProgress As Single = 1.0F
        ''' <summary>
        ''' Set only for a slide between two valid, different indices. IsSelectionMotionActive also
        ''' requires a running runner.
        ''' </summary>
        Private _hasSelectionMotion As Boolean
        Private _disposedLocal As Boolean

        ''' <summary>
        ''' Fluent factory. Items passed here go through the same normalization, 16-item cap and
        ''' selection normalization as SetItems.
        ''' </summary>
        Public Shared Function Create(Optional items As IEnumerable(Of String) = Nothing) As DRAVOLIOBreadcrumb
            Dim instance As New DRAVOLIOBreadcrumb()
            If items IsNot Nothing Then instance.SetItems(items)
            Return instance
        End Function

        Public Event SelectedIndexChanged As EventHandler

        Public ReadOnly Property ItemCount As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>
        ''' Assignments always go through SetSelectedIndexInternal with event raising on, so setting
        ''' an out-of-range value may store a normalized index, and setting the current value does
        ''' nothing.
        ''' </summary>
        Public Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
            Set(value As Integer)
                SetSelectedIndexInternal(value, True)
            End Set
        End Property

        Public ReadOnly Property SelectedText As String
            Get
                ' Returns an empty string instead of throwing when nothing is selected.
                If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then Return String.Empty
                Return _items(_selectedIndex)
            End Get
        End Property

        Public Property SeparatorText As String
            Get
                Return _separatorText
            End Get
            Set(value As String)
                ' Compares after normalization, so a value that normalizes to the current
                ' separator causes no relayout and no repaint.
                Dim normalized As String = NormalizeSeparatorText(value)
                If String.Equals(_separatorText, normalized, StringComparison.Ordinal) Then Return
                _separatorText = normalized
                ' The separator is part of the measured trail, so a change needs a size pass as
                ' well as a repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOBreadcrumb.SeparatorText")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Replaces the whole list. Blank items are skipped and do not count toward the cap, and
        ''' once 16 items are kept the rest of the sequence is not enumerated. Passing Nothing
        ''' clears the list.
        ''' </summary>
        Public Function SetItems(items As IEnumerable(Of String)) As DRAVOLIOBreadcrumb
            _items.Clear()

            If items IsNot Nothing Then
                For Each itemText As String In items
                    Dim normalized As String = NormalizeItemText(itemText)
                    If normalized.Length = 0 Then Continue For

                    _items.Add(normalized)
                    If _items.Count >= 16 Then Exit For
                Next
            End If

            ' The selection is clamped directly, not through SetSelectedIndexInternal, so a
            ' replaced list never raises SelectedIndexChanged and never starts a slide, even when
            ' the stored index changes.
            NormalizeSelectionAfterCollectionChange()
            ' Hover and pressed indices refer to the old list, so they are dropped before the next
            ' render can draw them on different items.
            ResetPointerState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOBreadcrumb.SetItems")
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Ignores blank text and ignores additions past 16 items without raising an error. Pointer
        ''' state is kept because existing indices stay valid when an item is appended.
        ''' </summary>
        Public Function AddItem(text As String) As DRAVOLIOBreadcrumb
            Dim normalized As String = NormalizeItemText(text)
            If normalized.Length = 0 Then Return Me
            If _items.Count >= 16 Then Return Me

            _items.Add(normalized)
            NormalizeSelectionAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOBreadcrumb.AddItem")
            InvalidateVisual()
            Return Me
        End Function

        Public Function ClearItems() As DRAVOLIOBreadcrumb
            ' Returning early for an empty list avoids a needless relayout and a selection event.
            If _items.Count = 0 Then Return Me

            _items.Clear()
            ' Goes through the event-raising setter, so listeners hear about the lost selection
            ' when the normalized value differs from the old one.
            SetSelectedIndexInternal(-1, True)
            ResetPointerState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOBreadcrumb.ClearItems")
            InvalidateVisual()
            Return Me
        End Function

        Public Function GetItemText(index As Integer) As String
            If index < 0 OrElse index >= _items.Count Then Return String.Empty
            Return _items(index)
        End Function

        Public Function WithSelectedIndex(index As Integer) As DRAVOLIOBreadcrumb
            SelectedIndex = index
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOBreadcrumb
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Both layout entry points run a full intrinsic measurement and return different parts of
        ''' the same result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Dim result As DRAVOLIOSizeResult = MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent)
            Return result.DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Dim result As DRAVOLIOSizeResult = MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent)
            Return result.MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            ' EnsureContext supplies a usable context when the caller passes none, and
            ' CreateSizeContext relies on this for Nothing.
            Dim measureContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim itemsWidth As Single = MeasureItemsWidthDip(measureContext)
            ' Clamps the measured trail to between 260 and 520 DIP. For example, a trail of 151
            ' DIP asks for 260, and one of 700 asks for 520.
            Dim desiredWidth As Single = Math.Max(260.0F, Math.Min(520.0F, itemsWidth))
            Dim desiredSize As New SKSize(desiredWidth, 36.0F)
            ' Height is fixed: 36 DIP preferred, 28 minimum, and the maximum height is also 36,
            ' while the maximum width is unbounded.
            Dim minSize As New SKSize(140.0F, 28.0F)
            Dim padding As New DRAVOLIOLayoutInset(8.0F, 4.0F, 8.0F, 4.0F)

            Return DRAVOLIOSizeResolver.FromMeasured(desiredSize, minSize, New SKSize(Single.PositiveInfinity, 36.0F), intent, measureContext, True, False, padding, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, False)
        End Function

        ''' <summary>
        ''' Mirrors the render layout in DIP: a 16 DIP base, each item at least 22 DIP or its text
        ''' plus 18, and 19 DIP per separator. Two items measuring 30 and 50 give 16 + 48 + 19 + 68
        ''' = 151.
        ''' </summary>
        Private Function MeasureItemsWidthDip(context As DRAVOLIOSizeContext) As Single
            Dim result As Single = 16.0F
            Dim count As Integer = Math.Max(1, _items.Count)
            For i As Integer = 0 To count - 1
                ' With no items, one "Home" placeholder is measured, which matches the single
                ' entry that BuildAllEntries draws in that case.
                Dim text As String = If(_items.Count = 0, "Home", _items(i))
                Dim measured As SKSize = DRAVOLIOLayoutTextMeasureGateway.Measure(context?.IntegrationContext, text, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, Single.PositiveInfinity, False).Size
                result += Math.Max(22.0F, measured.Width + 18.0F)
                If i < count - 1 Then result += 19.0F
            Next
            Return result
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            ' Skips degenerate surfaces. Early returns here and below leave the hit rectangles
            ' from the previous render in place.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim plan As DRAVOLIOBreadcrumbLayoutPlan = DRAVOLIOBreadcrumbLayoutPlan.Create(ctx, pixelBounds, SizeIntent)
            If plan Is Nothing Then Return

            _lastLayoutPlan = plan
            Dim dpi As Single = plan.Dpi
            ' Snapping happens before the padding is applied, so item rectangles start on whole
            ' device pixels.
            Dim contentBounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F Then Return

            Dim padding As New SKRect(contentBounds.Left + plan.PaddingHorizontalPx, contentBounds.Top + plan.PaddingVerticalPx, contentBounds.Right - plan.PaddingHorizontalPx, contentBounds.Bottom - plan.PaddingVerticalPx)
            If padding.Width <= 1.0F OrElse padding.Height <= 1.0F Then Return

            ' Direction is resolved per render and stored, so keyboard navigation follows what was
            ' drawn.
            Dim rtl As Boolean = ResolveRightToLeft()
            _lastRenderedRtl = rtl
            ' Entries must be built and drawn before DrawFocusRing, because the ring reads the
            ' rectangles that DrawEntries has just stored.
            Dim entries As List(Of RenderEntry) = BuildRenderEntries(ctx, padding.Width, plan)
            DrawEntries(canvas, ctx, padding, entries, plan, rtl)
            DrawFocusRing(canvas, ctx, padding, plan)
        End Sub

        ''' <summary>
        ''' Picks which entries to draw within maxWidthPx. The options are the tail-only form, the
        ''' full trail if it fits, or an ellipsis followed by as many trailing items as fit.
        ''' </summary>
        Private Function BuildRenderEntries(ctx As DRAVOLIOThemeContext, maxWidthPx As Single, plan As DRAVOLIOBreadcrumbLayoutPlan) As List(Of RenderEntry)
            If plan Is Nothing Then Return New List(Of RenderEntry)()

            Dim allEntries As List(Of RenderEntry) = BuildAllEntries(ctx, plan)
            If allEntries.Count <= 0 Then Return allEntries

            ' The tail-only form is an ellipsis plus the last item. The collapsed ellipsis carries
            ' index -1, so clicking it selects nothing.
            If plan.CollapseToTailOnly AndAlso allEntries.Count > 1 Then
                Dim tailEntries As New List(Of RenderEntry)()
                tailEntries.Add(CreateEntry("…", -1, ctx, plan))
                tailEntries.Add(allEntries(allEntries.Count - 1))
                If CalculateEntryWidth(tailEntries, plan) <= maxWidthPx OrElse maxWidthPx > 1.0F Then Return tailEntries
            End If

            If CalculateEntryWidth(allEntries, plan) <= maxWidthPx Then Return allEntries

            ' Overflow path. The ellipsis goes first, and the separator between it and the first
            ' kept item is reserved up front when computing remainingWidth.
            Dim result As New List(Of RenderEntry)()
            Dim overflow As RenderEntry = CreateEntry("…", -1, ctx, plan)
            result.Add(overflow)

            ' With maxWidthPx 300, an ellipsis of 30 and a separator with gaps of 20, the
            ' remaining width is 250.
            Dim remainingWidth As Single = Math.Max(0.0F, maxWidthPx - overflow.WidthPx - plan.SeparatorWidthPx - (plan.SeparatorGapPx * 2.0F))
            Dim tail As New List(Of RenderEntry)()
            Dim usedWidth As Single = 0.0F

            ' Walks backwards so the deepest items survive. Continuing the example with widths
            ' 100, 90 and 80 from the end: 100 fits (used 100), 90 plus 20 fits (used 210), 80
            ' plus 20 would reach 310, so the loop stops.
            For i As Integer = allEntries.Count - 1 To 0 Step -1
                Dim itemWidth As Single = allEntries(i).WidthPx
                If tail.Count > 0 Then itemWidth += plan.SeparatorWidthPx + (plan.SeparatorGapPx * 2.0F)

                If usedWidth + itemWidth > remainingWidth AndAlso tail.Count > 0 Then Exit For
                ' The last item is always kept even when it alone is too wide, so the current
                ' location never disappears. DrawItem and the text drawing then have to cope with
                ' an entry wider than the space.
                If usedWidth + itemWidth > remainingWidth AndAlso tail.Count = 0 Then
                    tail.Insert(0, allEntries(i))
                    Exit For
                End If

                tail.Insert(0, allEntries(i))
                usedWidth += itemWidth
            Next

            result.AddRange(tail)
            Return result
        End Function

        ''' <summary>
        ''' Item entries carry their list index for hit testing. The empty-list placeholder gets -1,
        ''' so it draws but never reacts to pointer input.
        ''' </summary>
        Private Function BuildAllEntries(ctx As DRAVOLIOThemeContext, plan As DRAVOLIOBreadcrumbLayoutPlan) As List(Of RenderEntry)
            Dim result As New List(Of RenderEntry)()
            If _items.Count = 0 Then
                result.Add(CreateEntry("Home", -1, ctx, plan))
                Return result
            End If

            For i As Integer = 0 To _items.Count - 1
                result.Add(CreateEntry(_items(i), i, ctx, plan))
            Next

            Return result
        End Function

        Private Function CreateEntry(text As String, index As Integer, ctx As DRAVOLIOThemeContext, plan As DRAVOLIOBreadcrumbLayoutPlan) As RenderEntry
            If plan Is Nothing Then
                Return New RenderEntry() With {.Text = If(text, String.Empty), .Index = index, .WidthPx = 1.0F}
            End If

            Dim textWidth As Single = MeasureTextWidthPx(ctx, text)
            ' An entry is at least 22 DIP wide, scaled by the plan's metric DPI, or its text width
            ' plus horizontal padding on both sides, whichever is larger.
            textWidth = Math.Max(22.0F * plan.MetricDpi, textWidth + plan.ItemPaddingHorizontalPx * 2.0F)
            Return New RenderEntry() With {.Text = If(text, String.Empty), .Index = index, .WidthPx = textWidth}
        End Function

        ''' <summary>
        ''' Sums entry widths plus one separator slot (the separator width and a gap on each side)
        ''' between neighbours, matching what DrawEntries advances per separator.
        ''' </summary>
        Private Shared Function CalculateEntryWidth(entries As List(Of RenderEntry), plan As DRAVOLIOBreadcrumbLayoutPlan) As Single
            If entries Is Nothing OrElse entries.Count = 0 Then Return 0.0F

            Dim result As Single = 0.0F
            For i As Integer = 0 To entries.Count - 1
                result += entries(i).WidthPx
                If i < entries.Count - 1 Then result += If(plan Is Nothing, 0.0F, plan.SeparatorWidthPx + (plan.SeparatorGapPx * 2.0F))
            Next

            Return result
        End Function

        Private Sub DrawEntries(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, entries As List(Of RenderEntry), plan As DRAVOLIOBreadcrumbLayoutPlan, isRtl As Boolean)
            ' The hit arrays are cleared first, so a render that draws nothing also leaves nothing
            ' clickable.
            _lastItemRects = Array.Empty(Of SKRect)()
            _lastItemIndices = Array.Empty(Of Integer)()

            If entries Is Nothing OrElse entries.Count = 0 OrElse plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            Dim rects As New List(Of SKRect)()
            Dim indices As New List(Of Integer)()
            Dim effectiveSeparator As String = ResolveSeparatorForDirection(isRtl)

            ' In right-to-left mode the first entry sits at the right edge and each next rectangle
            ' is placed to the left of the previous one, so the stored rectangles run right to
            ' left while indices keep trail order.
            If isRtl Then
                Dim x As Single = content.Right
                For i As Integer = 0 To entries.Count - 1
                    Dim itemRect As New SKRect(x - entries(i).WidthPx, content.Top, x, content.Bottom)
                    DrawItem(canvas, ctx, itemRect, entries(i), plan)
                    rects.Add(itemRect)
                    indices.Add(entries(i).Index)
                    x = itemRect.Left
                    If i < entries.Count - 1 Then
                        Dim separatorRect As New SKRect(x - (plan.SeparatorWidthPx + (plan.SeparatorGapPx * 2.0F)), content.Top, x, content.Bottom)
                        DrawSeparator(canvas, ctx, separatorRect, effectiveSeparator, plan)
                        x = separatorRect.Left
                    End If
                Next
            Else
                Dim x As Single = content.Left
                For i As Integer = 0 To entries.Count - 1
                    Dim itemRect As New SKRect(x, content.Top, x + entries(i).WidthPx, content.Bottom)
                    DrawItem(canvas, ctx, itemRect, entries(i), plan)
                    rects.Add(itemRect)
                    indices.Add(entries(i).Index)
                    x = itemRect.Right
                    If i < entries.Count - 1 Then
                        Dim separatorRect As New SKRect(x, content.Top, x + (plan.SeparatorWidthPx + (plan.SeparatorGapPx * 2.0F)), content.Bottom)
                        DrawSeparator(canvas, ctx, separatorRect, effectiveSeparator, plan)
                        x = separatorRect.Right
                    End If
                Next
            End If

            ' Painted after all items and separators, so the sliding highlight is drawn over them.
            ' It uses the local lists because the fields are only updated on the next lines.
            DrawSelectionMotionIndicator(canvas, ctx, rects, indices, plan)
            _lastItemRects = rects.ToArray()
            _lastItemIndices = indices.ToArray()
        End Sub

        Private Sub DrawItem(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, itemRect As SKRect, entry As RenderEntry, plan As DRAVOLIOBreadcrumbLayoutPlan)
            If plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            If itemRect.Width <= 1.0F OrElse itemRect.Height <= 1.0F Then Return

            Dim snapped As SKRect = PixelSnap.SnapRect(itemRect, dpi)
            Dim motionActive As Boolean = IsSelectionMotionActive()
            ' While a slide runs, the selected item's own fill is suppressed, because the moving
            ' indicator already represents it. The item regains its fill once the runner stops.
            Dim isSelected As Boolean = entry.Index >= 0 AndAlso entry.Index = _selectedIndex AndAlso Not motionActive
            Dim isHovered As Boolean = entry.Index >= 0 AndAlso entry.Index = _hoverIndex
            Dim isPressed As Boolean = entry.Index >= 0 AndAlso entry.Index = _pressedIndex

            ' Pressed beats selected, and selected beats hovered, so only one translucent accent
            ' fill is drawn per item.
            Dim backgroundAlpha As Byte = 0
            If isPressed Then
                backgroundAlpha = CByte(42)
            ElseIf isSelected Then
                backgroundAlpha = CByte(34)
            ElseIf isHovered Then
                backgroundAlpha = CByte(28)
            End If

            If backgroundAlpha > 0 Then
                Dim accent As SKColor = ResolveAccentColor(ctx)
                Dim fill As SKColor = accent.WithAlpha(backgroundAlpha)
                Dim radius As Single = PixelSnap.SafeRadius(plan.ItemRadiusPx)
                Using paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = fill}
                    canvas.DrawRoundRect(snapped, radius, radius, paint)
                End Using
            End If

            Dim textBounds As New SKRect(snapped.Left + plan.ItemPaddingHorizontalPx, snapped.Top, snapped.Right - plan.ItemPaddingHorizontalPx, snapped.Bottom)
            ' Entries narrower than their padding are drawn with a background but no text.
            If textBounds.Width <= 1.0F Then Return

            ' The overflow flag is true for any entry with a negative index, so the ellipsis and
            ' the "Home" placeholder both use the muted color.
            Dim color As SKColor = ResolveTextColor(ctx, isSelected, entry.Index < 0, Enabled)
            Privarex.UI.Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, entry.Text, textBounds, dpi, Privarex.UI.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Small, color, Privarex.UI.Values.TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        Private Sub DrawSeparator(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect, separatorText As String, plan As DRAVOLIOBreadcrumbLayoutPlan)
            If plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            Privarex.UI.Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, separatorText, bounds, dpi, Privarex.UI.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Small, ResolveSeparatorColor(ctx), Privarex.UI.Values.TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        Private Sub DrawSelectionMotionIndicator(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rects As List(Of SKRect), indices As List(Of Integer), plan As DRAVOLIOBreadcrumbLayoutPlan)
            ' Draws nothing unless a slide is running and the rendered rectangles are available.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse plan Is Nothing OrElse Not IsSelectionMotionActive() OrElse rects Is Nothing OrElse indices Is Nothing Then Return

            Dim fromRect As SKRect = FindRenderedItemRect(rects, indices, _selectionMotionFromIndex)
            Dim toRect As SKRect = FindRenderedItemRect(rects, indices, _selectionMotionToIndex)
            ' Either end of the slide may be hidden by the collapsing in BuildRenderEntries. If
            ' both are hidden there is nothing to draw, and if one is hidden the indicator stays
            ' still on the visible one.
            If fromRect.IsEmpty AndAlso toRect.IsEmpty Then Return

            If fromRect.IsEmpty Then fromRect = toRect
            If toRect.IsEmpty Then toRect = fromRect

            ' Interpolates the rectangle edge by edge. A left edge moving from 10 to 110 at
            ' progress 0.5 is at 60.
            Dim progress As Single = DRAVOLIOMotionSystem.ClampProgress(_selectionMotionProgress)
            Dim snapped As SKRect = PixelSnap.SnapRect(LerpRect(fromRect, toRect, progress), plan.Dpi)
            If snapped.Width <= 1.0F OrElse snapped.Height <= 1.0F Then Return

            Using paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = ResolveAccentColor(ctx).WithAlpha(CByte(34))}
                canvas.DrawRoundRect(snapped, PixelSnap.SafeRadius(plan.ItemRadiusPx), PixelSnap.SafeRadius(plan.ItemRadiusPx), paint)
            End Using
        End Sub

        Private Sub DrawFocusRing(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, plan As DRAVOLIOBreadcrumbLayoutPlan)
            If plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            ' The ring is drawn only when the control has keyboard focus and a selected item is
            ' among the stored rectangles, so a selection collapsed behind the ellipsis shows no
            ' ring.
            If Not HasKeyboardFocus OrElse _selectedIndex < 0 OrElse _lastItemRects Is Nothing Then Return

            For i As Integer = 0 To _lastItemRects.Length - 1
                If i >= _lastItemIndices.Length OrElse _lastItemIndices(i) <> _selectedIndex Then Continue For

                Dim rect As SKRect = PixelSnap.SnapRect(_lastItemRects(i), dpi)
                ' The ring is pushed outward by FocusInflatePx, and its corner radius grows by the
                ' same amount so it stays concentric with the item's rounded fill.
                rect.Inflate(plan.FocusInflatePx, plan.FocusInflatePx)
                Dim radius As Single = PixelSnap.SafeRadius(plan.ItemRadiusPx + plan.FocusInflatePx)
                Using paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = plan.FocusStrokePx, .Color = ResolveAccentColor(ctx).WithAlpha(CByte(150))}
                    canvas.DrawRoundRect(rect, radius, radius, paint)
                End Using
                Exit For
            Next
        End Sub

        ''' <summary>
        ''' Repaints only when the hovered index actually changes, so plain mouse motion over one
        ''' item costs nothing.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            Dim index As Integer = HitIndex(ptPx)
            If index = _hoverIndex Then Return

            _hoverIndex = index
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Presses that miss every item, or that land on the ellipsis or placeholder, return False
        ''' so the event stays unhandled.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> MouseButtons.Left Then Return False

            Dim index As Integer = HitIndex(ptPx)
            If index < 0 Then Return False

            RequestFocus()
            _pressedIndex = index
            _hoverIndex = index
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> MouseButtons.Left Then Return False

            ' The press is cleared before the hit test, so any release ends the pressed look.
            Dim pressed As Integer = _pressedIndex
            _pressedIndex = -1
            Dim index As Integer = HitIndex(ptPx)

            ' A click counts only when press and release hit the same item, so dragging off an
            ' item cancels the selection but still consumes the release.
            If pressed >= 0 AndAlso pressed = index Then
                SetSelectedIndexInternal(index, True)
                InvalidateVisual()
                Return True
            End If

            If pressed >= 0 Then
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Leaving the control clears hover and press, so releasing outside never selects anything.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            If _hoverIndex = -1 AndAlso _pressedIndex = -1 Then Return

            ResetPointerState()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            ResetPointerState()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            ResetPointerState()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Keys are ignored with an empty list, which matches WantsKeyboardFocus refusing focus in
        ''' that state.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            If _items.Count <= 0 Then Return False

            Select Case keyCode
                Case Keys.Left
                    ' Left and Right are swapped in right-to-left mode, so the arrow moves toward
                    ' the item drawn on that side. ResolveMoveIndex decides the range behaviour at
                    ' the ends.
                    MoveSelection(If(_lastRenderedRtl, 1, -1))
                    Return True

                Case Keys.Right
                    MoveSelection(If(_lastRenderedRtl, -1, 1))
                    Return True

                Case Keys.Home
                    SetSelectedIndexInternal(0, True)
                    Return True

                Case Keys.End
                    SetSelectedIndexInternal(_items.Count - 1, True)
                    Return True

                ' With a selection, Return and Space re-raise SelectedIndexChanged without
                ' changing the index. Without one, the current index is passed back through
                ' normalization, and the event fires only if that produces a different index.
                Case Keys.Return, Keys.Space
                    If _selectedIndex >= 0 Then
                        RaiseSelectedIndexChangedSafe()
                    Else
                        SetSelectedIndexInternal(_selectedIndex, True)
                    End If
                    Return True
            End Select

            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Visible AndAlso Enabled AndAlso _items.Count > 0
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return WantsKeyboardFocus()
        End Function

        ''' <summary>
        ''' Scans the rectangles from the last render in order and returns the first item that
        ''' contains the point. Negative indices are skipped, so the ellipsis and placeholder are
        ''' not hit targets.
        ''' </summary>
        Private Function HitIndex(ptPx As SKPoint) As Integer
            If _lastItemRects Is Nothing OrElse _lastItemIndices Is Nothing Then Return -1

            For i As Integer = 0 To _lastItemRects.Length - 1
                If i >= _lastItemIndices.Length Then Exit For
                If _lastItemIndices(i) >= 0 AndAlso _lastItemRects(i).Contains(ptPx.X, ptPx.Y) Then Return _lastItemIndices(i)
            Next

            Return -1
        End Function

        Private Sub MoveSelection(delta As Integer)
            If _items.Count <= 0 Then Return
            ' The path policy computes the target from the current index, the step and the item
            ' count, and the internal setter then handles normalization, motion and the event.
            SetSelectedIndexInternal(DRAVOLIOBreadcrumbPathPolicy.ResolveMoveIndex(_selectedIndex, delta, _items.Count), True)
        End Sub

        ''' <summary>
        ''' All user-facing selection changes pass through here. The order matters: the index is
        ''' stored before the motion starts and before handlers run, so a handler reading
        ''' SelectedIndex sees the new value.
        ''' </summary>
        Private Sub SetSelectedIndexInternal(value As Integer, raiseChanged As Boolean)
            Dim normalized As Integer = NormalizeIndex(value)
            If _selectedIndex = normalized Then Return

            Dim previousSelectedIndex As Integer = _selectedIndex
            _selectedIndex = normalized
            StartSelectionMotion(previousSelectedIndex, normalized)
            If raiseChanged Then RaiseSelectedIndexChangedSafe()
            InvalidateVisual()
        End Sub

        Private Sub StartSelectionMotion(previousIndex As Integer, nextIndex As Integer)
            ' Any running slide is disposed first, so a fast series of changes always animates
            ' from the previous selection and never stacks runners.
            StopSelectionMotion()

            ' No slide when moving from or to no selection, because one end would have no
            ' rectangle.
            If previousIndex < 0 OrElse nextIndex < 0 OrElse previousIndex = nextIndex Then
                _hasSelectionMotion = False
                _selectionMotionProgress = 1.0F
                Return
            End If

            _selectionMotionFromIndex = previousIndex
            _selectionMotionToIndex = nextIndex
            _selectionMotionProgress = 0.0F
            _hasSelectionMotion = True

            Dim transitionPlan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.IndicatorMove, 0.0F, 1.0F)
            ' When the motion system declines to animate, the slide is completed at once, so the
            ' selected fill shows immediately.
            If Not transitionPlan.ShouldAnimate Then
                CompleteSelectionMotionFrame(Nothing)
                Return
            End If

            ' The runner reports frames to ApplySelectionMotionFrame and completion to
            ' CompleteSelectionMotionFrame, and requests repaints through InvalidateVisual.
            _selectionMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me, "DRAVOLIOBreadcrumb.SelectionIndicator", transitionPlan, AddressOf InvalidateVisual, AddressOf ApplySelectionMotionFrame, AddressOf CompleteSelectionMotionFrame, Nothing)
            _selectionMotionRunner.Start()
        End Sub

        Private Sub ApplySelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return

            ' Frame values are clamped to the 0 to 1 range before they are stored.
            _selectionMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            InvalidateVisual()
        End Sub

        Private Sub CompleteSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            _selectionMotionProgress = 1.0F
            _hasSelectionMotion = False
            ' Dropping the runner makes IsSelectionMotionActive false, which returns the normal
            ' selected fill in DrawItem.
            _selectionMotionRunner = Nothing
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Used both before a new slide and during disposal. It leaves progress at 1, the settled
        ''' value.
        ''' </summary>
        Private Sub StopSelectionMotion()
            If _selectionMotionRunner IsNot Nothing Then
                _selectionMotionRunner.Dispose()
                _selectionMotionRunner = Nothing
            End If

            _hasSelectionMotion = False
            _selectionMotionProgress = 1.0F
        End Sub

        Private Function IsSelectionMotionActive() As Boolean
            Return _hasSelectionMotion AndAlso _selectionMotionRunner IsNot Nothing AndAlso _selectionMotionRunner.IsRunning
        End Function

        ''' <summary>
        ''' Returns SKRect.Empty when the index was not drawn. DrawSelectionMotionIndicator relies
        ''' on this to detect ends hidden by collapsing.
        ''' </summary>
        Private Shared Function FindRenderedItemRect(rects As List(Of SKRect), indices As List(Of Integer), targetIndex As Integer) As SKRect
            If rects Is Nothing OrElse indices Is Nothing OrElse targetIndex < 0 Then Return SKRect.Empty

            For i As Integer = 0 To Math.Min(rects.Count, indices.Count) - 1
                If indices(i) = targetIndex Then Return rects(i)
            Next

            Return SKRect.Empty
        End Function

        Private Shared Function LerpRect(fromRect As SKRect, toRect As SKRect, progress As Single) As SKRect
            progress = DRAVOLIOMotionSystem.ClampProgress(progress)
            Return New SKRect(LerpSingle(fromRect.Left, toRect.Left, progress), LerpSingle(fromRect.Top, toRect.Top, progress), LerpSingle(fromRect.Right, toRect.Right, progress), LerpSingle(fromRect.Bottom, toRect.Bottom, progress))
        End Function

        Private Shared Function LerpSingle(fromValue As Single, toValue As Single, progress As Single) As Single
            Return fromValue + ((toValue - fromValue) * progress)
        End Function

        Private Function NormalizeIndex(value As Integer) As Integer
            Return DRAVOLIOBreadcrumbPathPolicy.NormalizeSelectedIndex(value, _items.Count)
        End Function

        Private Sub NormalizeSelectionAfterCollectionChange()
            ' Writes the field directly, without motion or an event. Callers that need
            ' notification go through SetSelectedIndexInternal instead.
            _selectedIndex = DRAVOLIOBreadcrumbPathPolicy.NormalizeSelectedIndex(_selectedIndex, _items.Count)
        End Sub

        Private Sub ResetPointerState()
            _hoverIndex = -1
            _pressedIndex = -1
        End Sub

        ''' <summary>
        ''' Handler exceptions are caught and passed to the exception silencer, so a failing
        ''' subscriber cannot break the pointer or key handling that triggered it.
        ''' </summary>
        Private Sub RaiseSelectedIndexChangedSafe()
            Try
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOBreadcrumb.SelectedIndexChanged", NameOf(RaiseSelectedIndexChangedSafe))
            End Try
        End Sub

        Private Function MeasureTextWidthPx(ctx As DRAVOLIOThemeContext, text As String) As Single
            ' Without a theme typography, width is estimated at 7 px per character with a minimum
            ' of 1, so "abc" measures 21.
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return Math.Max(1.0F, (If(text, String.Empty)).Length * 7.0F)

            Dim paint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTextStyle.Small, ResolvePrimaryTextColor(ctx))
            If paint Is Nothing Then Return Math.Max(1.0F, (If(text, String.Empty)).Length * 7.0F)

            Return Math.Max(1.0F, DRAVOLIOShapedText.MeasureWidth(If(text, String.Empty), paint))
        End Function

        Friend Shared Function CreateBreadcrumbReadinessManifest() As DRAVOLIOBreadcrumbReadinessManifest
            Return DRAVOLIOBreadcrumbReadinessManifest.CreateCurrent()
        End Function

        Private Shared Function ResolveRightToLeft() As Boolean
            Return DRAVOLIOBreadcrumbPathPolicy.ResolveRightToLeft()
        End Function

        Private Function ResolveSeparatorForDirection(isRtl As Boolean) As String
            Return DRAVOLIOBreadcrumbPathPolicy.ResolveSeparatorForDirection(_separatorText, isRtl)
        End Function

        Private Shared Function NormalizeItemText(value As String) As String
            Return DRAVOLIOBreadcrumbPathPolicy.NormalizeItemText(value)
        End Function

        Private Shared Function NormalizeSeparatorText(value As String) As String
            Return DRAVOLIOBreadcrumbPathPolicy.NormalizeSeparatorText(value)
        End Function

        Private Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText
            Return Privarex.UI.Values.Color.Text.Primary
        End Function

        Private Shared Function ResolveMutedTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.MutedText
            Return SKColors.Gray
        End Function

        Private Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
            ' Accent falls back from the brand primary to the semantic info color, and then to a
            ' fixed blue when no theme is present.
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return SKColors.DodgerBlue
        End Function

        ''' <summary>
        ''' Precedence: disabled first, then overflow or placeholder, then active, then normal. So a
        ''' disabled control mutes even its selected item.
        ''' </summary>
        Private Shared Function ResolveTextColor(ctx As DRAVOLIOThemeContext, active As Boolean, overflow As Boolean, enabled As Boolean) As SKColor
            If ctx Is Nothing Then Return SKColors.Gray
            If Not enabled Then Return ResolveMutedTextColor(ctx).WithAlpha(CByte(115))
            If overflow Then Return ResolveMutedTextColor(ctx).WithAlpha(CByte(150))
            If active Then Return ResolveAccentColor(ctx).WithAlpha(CByte(218))
            Return ResolvePrimaryTextColor(ctx).WithAlpha(CByte(218))
        End Function

        Private Shared Function ResolveSeparatorColor(ctx As DRAVOLIOThemeContext) As SKColor
            Return ResolveMutedTextColor(ctx).WithAlpha(CByte(135))
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The local flag makes a repeated Dispose a no-op, so the runner is stopped and the
            ' base class disposed only once.
            If _disposedLocal Then Return
            _disposedLocal = True
            StopSelectionMotion()
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Per-render value describing one drawn entry: its text, its item index (-1 for the
        ''' ellipsis or placeholder) and its pixel width, including padding.
        ''' </summary>
        Private Structure RenderEntry
            Friend Text As String
            Friend Index As Integer
            Friend WidthPx As Single
        End Structure
    End Class
End Namespace
