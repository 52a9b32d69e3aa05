' Renders a vertical timeline of titled entries and handles its input. Each entry shows a
' state-colored marker on a rail, a title, an optional timestamp and an optional detail line.
' Public mutators change the entry list and the selection, ask the host for a new layout, raise
' events and repaint. Measurement reproduces the header-plus-rows height, so the host can size the
' control before it is drawn. Render draws the background, the header and then the rows, and it
' records one hit rectangle per drawn row. The mouse and keyboard handlers test against those
' rectangles and move the selection, which is bounded by the policy type.
Imports System.Windows.Forms
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components
    ''' <summary>
    ''' The timeline takes part in host layout through both size contracts. It keeps its items,
    ''' selection, hover and press state privately, and hit rectangles from the last paint map
    ''' pointer positions back to item indices.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOTimeline
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once per type, the first time the class is used, and shared by every instance.
        ''' Render asserts it before drawing, and both focus policies take it as input.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTimeline))

        ''' <summary>
        ''' The factory runs both texts through the same normalization as the property setters.
        ''' Title falls back to "Timeline" and description falls back to the stock sentence. This
        ''' path assigns the backing fields directly, so no layout request, event or repaint happens
        ''' during construction.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing,
                                      Optional description As String = Nothing) As DRAVOLIOTimeline
            Return New DRAVOLIOTimeline With {
                ._title = NormalizeText(title, "Timeline"),
                ._description = NormalizeText(description, "Application-owned activity shown through a Privarex UI visual timeline surface.")
            }
        End Function

        ''' <summary>
        ''' Raised after an add, a clear or a removal, once the list and the selection are already
        ''' updated. A handler that throws is silenced and does not undo the change.
        ''' </summary>
        Public Event ItemsChanged As EventHandler
        ''' <summary>
        ''' Raised whenever the stored selection changes through the property, a clear, a removal or
        ''' input. When the first added item is selected automatically, this event is not raised,
        ''' because AddItem writes the field directly.
        ''' </summary>
        Public Event SelectedIndexChanged As EventHandler
        ''' <summary>
        ''' Raised on a left click that is pressed and released over the same row, and on Enter or
        ''' Space while an item is selected. On a click it comes after the selection has been
        ''' updated.
        ''' </summary>
        Public Event ItemClicked As EventHandler

        ''' <summary>
        ''' Entries in display order. The position of an entry in this list is its index for
        ''' selection, hover, press and hit testing.
        ''' </summary>
        Private ReadOnly _items As New List(Of TimelineEntry)
        ''' <summary>
        ''' Pixel-space row rectangles filled during the last DrawItems call, one per drawn row in
        ''' index order. Rows that did not fit have no rectangle, and before the first paint the
        ''' list is empty, so HitTest finds nothing.
        ''' </summary>
        Private ReadOnly _hitRects As New List(Of SKRect)

        Private _title As String = "Timeline"
        Private _description As String = "Application-owned activity shown through a Privarex UI visual timeline surface."
        Private _compact As Boolean
        ''' <summary>
        ''' -1 means no selection; otherwise the value is kept within the item range by
        ''' NormalizeSelection.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        ''' <summary>
        ''' Row under the pointer, or -1. It only changes the row fill alpha, and it is reset
        ''' whenever the list changes so it never points at a shifted row.
        ''' </summary>
        Private _hoveredIndex As Integer = -1
        ''' <summary>
        ''' Row where the left button went down. OnMouseUp compares it with the release row to
        ''' decide whether a click happened. It is cleared on release, leave, cancel, focus loss and
        ''' list changes.
        ''' </summary>
        Private _pressedIndex As Integer = -1
        ''' <summary>
        ''' Guards against running the base disposal more than once.
        ''' </summary>
        Private _disposedLocal As Boolean

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Null or unusable input becomes "Timeline", so the header always has text.
                Dim normalized = NormalizeText(value, "Timeline")
                ' Setting the same text again does nothing, which avoids a needless layout pass
                ' and repaint.
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                ' Title height is part of the measured height, so a layout refresh is requested
                ' and not just a repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTimeline.Title")
                InvalidateVisual()
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                ' The fallback here is empty rather than the factory's sentence. An empty
                ' description removes the description line from both drawing and measurement.
                Dim normalized = NormalizeText(value, String.Empty)
                If String.Equals(_description, normalized, StringComparison.Ordinal) Then Return
                _description = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTimeline.Description")
                InvalidateVisual()
            End Set
        End Property

        Public Property Compact As Boolean
            Get
                Return _compact
            End Get
            Set(value As Boolean)
                If _compact = value Then Return
                _compact = value
                ' Compact mode changes the row height taken from the policy, and it hides detail
                ' lines. Both measurement and drawing depend on it.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTimeline.Compact")
                InvalidateVisual()
            End Set
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
            Set(value As Integer)
                ' The requested index is clamped or rejected by the policy against the current
                ' count before it is compared. Comparing the normalized value means an
                ' out-of-range request that normalizes to the current selection raises nothing.
                Dim normalized = NormalizeSelection(value)
                If _selectedIndex = normalized Then Return
                _selectedIndex = normalized
                RaiseSelectedIndexChangedSafe()
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property ItemCount As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function AddItem(title As String,
                                Optional detail As String = "",
                                Optional timestampText As String = "",
                                Optional state As DRAVOLIOTimelineItemState = DRAVOLIOTimelineItemState.Normal) As DRAVOLIOTimeline
            ' Once the list reaches the policy's normalized limit, further adds are ignored
            ' silently and the method still returns the same instance, so chained calls keep
            ' working.
            If _items.Count >= DRAVOLIOTimelineVisualPolicy.NormalizeMaxItems(120) Then Return Me
            _items.Add(New TimelineEntry(title, detail, timestampText, state))
            ' The first item becomes selected if nothing was selected before. This writes the
            ' field directly, so SelectedIndexChanged is not raised for it.
            If _selectedIndex < 0 AndAlso _items.Count = 1 Then _selectedIndex = 0
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTimeline.AddItem")
            RaiseItemsChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        Public Function ClearItems() As DRAVOLIOTimeline
            ' An already empty list returns early, so no events fire and no layout is requested.
            If _items.Count = 0 Then Return Me
            _items.Clear()
            ' Hit rectangles and pointer indices are dropped at once, so input that arrives before
            ' the next paint cannot hit a removed row.
            _hitRects.Clear()
            _hoveredIndex = -1
            _pressedIndex = -1
            ' The selection event fires before ItemsChanged, so handlers of either event see a
            ' fully updated state.
            If _selectedIndex <> -1 Then
                _selectedIndex = -1
                RaiseSelectedIndexChangedSafe()
            End If
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTimeline.ClearItems")
            RaiseItemsChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Out-of-range indices are ignored. After removal, the selection keeps pointing at the
        ''' same entry where it can.
        ''' </summary>
        Public Function RemoveItemAt(index As Integer) As DRAVOLIOTimeline
            If index < 0 OrElse index >= _items.Count Then Return Me
            _items.RemoveAt(index)
            _hoveredIndex = -1
            _pressedIndex = -1
            ' This is evaluated after RemoveAt, so it checks the current selection against the
            ' shortened count.
            Dim previousSelection = NormalizeSelection(_selectedIndex)
            ' An item before the selection was removed, so the selected entry moved up one.
            ' Example: with five items and index 3 selected, removing index 1 gives a selection of
            ' 2.
            If index < _selectedIndex Then
                _selectedIndex -= 1
                RaiseSelectedIndexChangedSafe()
            ElseIf _selectedIndex = index Then
                ' The selected item itself was removed, and the entry that moved into its slot
                ' takes the selection. Example: removing the last of five items (index 4) gives
                ' Min(4, 3) = 3, the new last item.
                _selectedIndex = Math.Min(index, _items.Count - 1)
                ' Removing the only item leaves no selection.
                If _items.Count = 0 Then _selectedIndex = -1
                RaiseSelectedIndexChangedSafe()
            ElseIf _selectedIndex <> previousSelection Then
                _selectedIndex = previousSelection
                RaiseSelectedIndexChangedSafe()
            End If
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTimeline.RemoveItemAt")
            RaiseItemsChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        Public Function GetItemTitle(index As Integer) As String
            ' The four item accessors return a neutral value for an out-of-range index instead of
            ' throwing.
            If index < 0 OrElse index >= _items.Count Then Return String.Empty
            Return _items(index).Title
        End Function

        Public Function GetItemDetail(index As Integer) As String
            If index < 0 OrElse index >= _items.Count Then Return String.Empty
            Return _items(index).Detail
        End Function

        Public Function GetItemTimestampText(index As Integer) As String
            If index < 0 OrElse index >= _items.Count Then Return String.Empty
            Return _items(index).TimestampText
        End Function

        Public Function GetItemState(index As Integer) As DRAVOLIOTimelineItemState
            If index < 0 OrElse index >= _items.Count Then Return DRAVOLIOTimelineItemState.Normal
            Return _items(index).State
        End Function

        ''' <summary>
        ''' The fluent helpers go through the properties, so normalization, change checks, layout
        ''' requests and events all apply.
        ''' </summary>
        Public Function WithTitle(value As String) As DRAVOLIOTimeline
            Title = value
            Return Me
        End Function

        Public Function WithDescription(value As String) As DRAVOLIOTimeline
            Description = value
            Return Me
        End Function

        Public Function WithCompact(Optional value As Boolean = True) As DRAVOLIOTimeline
            Compact = value
            Return Me
        End Function

        Public Function WithSelectedIndex(index As Integer) As DRAVOLIOTimeline
            SelectedIndex = index
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOTimeline
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Both layout-contract calls run the full intrinsic measurement and keep only one part of
        ''' the result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Dim result = MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent)
            Return result.DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Dim result = MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent)
            Return result.MinSize
        End Function

        ''' <summary>
        ''' Width defaults to 720 dip, with a minimum of 320 by 140 and a maximum width of 980.
        ''' Height has no upper bound and follows the content from CalculateDesiredHeightDip. The
        ''' resolver combines these limits with the caller's size intent and the measure context.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim measureContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim desiredHeight = CalculateDesiredHeightDip()
            Dim defaultSize = New SKSize(720.0F, desiredHeight)
            Dim minSize = New SKSize(320.0F, 140.0F)
            Dim padding = New DRAVOLIOLayoutInset(18.0F, 16.0F, 18.0F, 16.0F)
            Return DRAVOLIOSizeResolver.FromMeasured(
                defaultSize,
                minSize,
                New SKSize(980.0F, Single.PositiveInfinity),
                intent,
                measureContext,
                True,
                True,
                padding,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' This mirrors the vertical layout in DrawHeader and DrawItems and has to change with it.
        ''' The description adds 25 (its 5 dip gap and 20 dip line), 14 is the gap after the header,
        ''' and each row after the first adds a 6 dip gap. For example, 3 items with a description
        ''' give 109 plus 3 row heights. An empty list still reserves one row for the placeholder.
        ''' </summary>
        Private Function CalculateDesiredHeightDip() As Single
            ' The 32 dip here is on top of the header and row geometry that Render draws, and the
            ' 26 dip that follows is the title line height used by DrawHeader.
            Dim height As Single = 32.0F
            height += 26.0F
            If _description.Length > 0 Then height += 25.0F
            height += 14.0F
            ' Measures at least one row even when the list is empty, because DrawItems draws a
            ' placeholder row in that case.
            Dim rowCount As Integer = Math.Max(1, _items.Count)
            height += rowCount * ResolveRowHeightDip()
            height += Math.Max(0, rowCount - 1) * 6.0F
            ' The result never goes below the 140 dip minimum height passed to the resolver.
            Return Math.Max(140.0F, height)
        End Function

        Private Function ResolveRowHeightDip() As Single
            Return DRAVOLIOTimelineVisualPolicy.ResolveRowHeightDip(_compact)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' Without a layout context, the default context from the metrics helper is used, so
            ' measurement still works outside a layout pass.
            Return If(context Is Nothing, DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing), context.ToSizeContext())
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            ' Nothing is drawn for a missing canvas or theme, or for bounds one pixel wide or high
            ' or smaller.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
            _contract.AssertConsumable()

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            ' Bounds are snapped to device pixels with a DPI made safe by PixelSnap before any
            ' geometry is derived from them.
            Dim bounds = PixelSnap.SnapRect(pixelBounds, dpi)
            Dim layoutPlan = DRAVOLIOTimelineLayoutPlan.Create(ctx, bounds, SizeIntent)
            ' All dip-to-pixel scaling below uses the plan's metric DPI rather than the raw theme
            ' DPI.
            Dim metricDpi = layoutPlan.MetricDpi
            Dim radius = PixelSnap.SafeRadius(18.0F * metricDpi)

            ' The surface is drawn over the full bounds first, so the header and rows paint on top
            ' of it.
            DrawSurface(canvas, ctx, bounds, radius, metricDpi)

            Dim content = layoutPlan.ContentRectPx
            ' The layout plan's content rectangle is used for everything after the surface. If
            ' padding leaves almost no room, only the surface is drawn and the hit rectangles from
            ' the earlier paint stay in place.
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return
            ' DrawHeader returns the y position where the rows start, so the row area always
            ' begins below whatever header lines were drawn.
            Dim bodyTop = DrawHeader(canvas, ctx, content, metricDpi)

            DrawItems(canvas, ctx, New SKRect(
                content.Left,
                bodyTop,
                content.Right,
                content.Bottom),
                metricDpi,
                ResolveRightToLeft())
        End Sub

        Private Sub DrawSurface(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect, radius As Single, dpi As Single)
            Using fill = New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveSurfaceColor(ctx).WithAlpha(30)
            }
                canvas.DrawRoundRect(bounds, radius, radius, fill)
            End Using

            Using stroke = New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                .Color = ResolveAccentColor(ctx).WithAlpha(42)
            }
                canvas.DrawRoundRect(bounds, radius, radius, stroke)
            End Using
        End Sub

        ''' <summary>
        ''' The title gets a fixed 26 dip line. The optional description adds a 5 dip gap and a 20
        ''' dip line. The return value adds 14 dip below the last line. These numbers must stay in
        ''' line with CalculateDesiredHeightDip.
        ''' </summary>
        Private Function DrawHeader(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, dpi As Single) As Single
            Dim titleRect = New SKRect(content.Left, content.Top, content.Right, content.Top + 26.0F * dpi)
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                _title,
                titleRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Headline,
                ResolvePrimaryTextColor(ctx).WithAlpha(226),
                TypographyTextPrimitives.TextAlign.Left,
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)

            Dim cursorY = titleRect.Bottom
            If _description.Length > 0 Then
                cursorY += 5.0F * dpi
                Dim descRect = New SKRect(content.Left, cursorY, content.Right, cursorY + 20.0F * dpi)
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    _description,
                    descRect,
                    dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
                    ResolveMutedTextColor(ctx).WithAlpha(154),
                    TypographyTextPrimitives.TextAlign.Left,
                    False,
                    Nothing,
                    0.6F,
                    18,
                    0,
                    0.75F,
                    Nothing,
                    Nothing)
                cursorY = descRect.Bottom
            End If
            Return cursorY + 14.0F * dpi
        End Function

        Private Sub DrawItems(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, itemsBounds As SKRect, dpi As Single, isRtl As Boolean)
            ' Hit rectangles are rebuilt on each paint, so they always match the current layout
            ' and list.
            _hitRects.Clear()
            Dim rowHeight = ResolveRowHeightDip() * dpi
            Dim top = itemsBounds.Top
            ' An empty list draws a single placeholder row, clipped to the available height. Its
            ' rectangle is recorded, but HitTest returns -1 whenever the list is empty, so the
            ' placeholder never reacts to input.
            If _items.Count = 0 Then
                Dim emptyRect = New SKRect(itemsBounds.Left, top, itemsBounds.Right, Math.Min(itemsBounds.Bottom, top + rowHeight))
                _hitRects.Add(emptyRect)
                DrawEmptyRow(canvas, ctx, emptyRect, dpi)
                Return
            End If

            ' The rail sits 20 dip in from the leading edge, which is the right edge when
            ' right-to-left is in effect.
            Dim railX As Single = If(isRtl,
                itemsBounds.Right - 20.0F * dpi,
                itemsBounds.Left + 20.0F * dpi)
            Dim firstMarkerY = top + rowHeight / 2.0F
            ' The rail runs from the first marker center to where the last marker center would be.
            ' Example at dpi 1 with 60 px rows and three items: it runs from top+30 to top+30+2×66
            ' = top+162. It is then clamped to half a row above the bottom, so it never extends
            ' past the drawable rows.
            Dim lastMarkerY = firstMarkerY + Math.Max(0, _items.Count - 1) * (rowHeight + 6.0F * dpi)
            DrawRail(canvas, ctx, railX, firstMarkerY, Math.Min(lastMarkerY, itemsBounds.Bottom - rowHeight / 2.0F), dpi)

            For i = 0 To _items.Count - 1
                ' Rows that would overflow the area (with 0.5 px tolerance) end the loop. Later
                ' items are not drawn and get no hit rectangle, so they cannot be clicked.
                If top + rowHeight > itemsBounds.Bottom + 0.5F Then Exit For
                Dim rowRect = New SKRect(itemsBounds.Left, top, itemsBounds.Right, top + rowHeight)
                _hitRects.Add(rowRect)
                DrawTimelineItem(canvas, ctx, rowRect, railX, _items(i), i, dpi, isRtl)
                ' Each following row starts 6 dip below the previous one. This is the same gap
                ' used in the height calculation and the rail length.
                top = rowRect.Bottom + 6.0F * dpi
            Next
        End Sub

        Private Sub DrawRail(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, railX As Single, topY As Single, bottomY As Single, dpi As Single)
            ' A single item gives a zero-length rail, which is skipped.
            If bottomY <= topY Then Return
            Using rail = New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 2.0F * dpi),
                .StrokeCap = SKStrokeCap.Round,
                .Color = ResolveAccentColor(ctx).WithAlpha(92)
            }
                canvas.DrawLine(railX, topY, railX, bottomY, rail)
            End Using
        End Sub

        Private Sub DrawTimelineItem(canvas As SKCanvas,
                                     ctx As DRAVOLIOThemeContext,
                                     rowRect As SKRect,
                                     railX As Single,
                                     entry As TimelineEntry,
                                     index As Integer,
                                     dpi As Single,
                                     isRtl As Boolean)
            Dim rect = PixelSnap.SnapRect(rowRect, dpi)
            Dim selected = index = _selectedIndex
            Dim hovered = index = _hoveredIndex
            ' Fill alpha marks the state: 54 when selected, 28 when hovered, 20 otherwise.
            ' Selection takes priority over hover.
            Dim fillAlpha As Byte = If(selected, CByte(54), If(hovered, CByte(28), CByte(20)))
            Dim radius = PixelSnap.SafeRadius(14.0F * dpi)

            Using fill = New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveSurfaceColor(ctx).WithAlpha(fillAlpha)
            }
                canvas.DrawRoundRect(rect, radius, radius, fill)
            End Using

            ' Markers share the rail's x position and sit at the row's vertical center, so they
            ' line up on the rail.
            Dim markerCenter = New SKPoint(railX, rect.MidY)
            DrawMarker(canvas, ctx, markerCenter, entry.State, selected, dpi)

            Dim textLeft As Single
            Dim textRight As Single
            ' Text sits on the far side of the rail from the leading edge, with 18 dip after the
            ' rail and 12 dip before the row edge. In right-to-left mode the two sides swap.
            If isRtl Then
                textLeft = rect.Left + 12.0F * dpi
                textRight = railX - 18.0F * dpi
            Else
                textLeft = railX + 18.0F * dpi
                textRight = rect.Right - 12.0F * dpi
            End If
            ' If the text area would be 4 dip wide or less, only the row fill and marker are
            ' drawn.
            If textRight <= textLeft + 4.0F * dpi Then Return

            Dim textRect = New SKRect(textLeft, rect.Top + 8.0F * dpi, textRight, rect.Bottom - 8.0F * dpi)
            ' The timestamp takes at most 116 dip or 34 percent of the text width. Example at dpi
            ' 1: a 400 px text area gives Min(116, 136) = 116, and a 200 px area gives 68. Without
            ' a timestamp it takes no space.
            Dim timestampWidth = If(entry.TimestampText.Length > 0, Math.Min(116.0F * dpi, textRect.Width * 0.34F), 0.0F)
            Dim titleRect As SKRect
            Dim timestampRect As SKRect
            If isRtl Then
                timestampRect = New SKRect(textRect.Left, textRect.Top, textRect.Left + timestampWidth, textRect.Top + 19.0F * dpi)
                titleRect = New SKRect(textRect.Left + timestampWidth + 8.0F * dpi, textRect.Top, textRect.Right, textRect.Top + 22.0F * dpi)
            Else
                ' The title takes the remaining width minus an 8 dip gap, and the timestamp sits
                ' at the trailing edge. The right-to-left branch above mirrors both.
                titleRect = New SKRect(textRect.Left, textRect.Top, textRect.Right - timestampWidth - 8.0F * dpi, textRect.Top + 22.0F * dpi)
                timestampRect = New SKRect(textRect.Right - timestampWidth, textRect.Top, textRect.Right, textRect.Top + 19.0F * dpi)
            End If

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                entry.Title,
                titleRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                ResolveItemTextColor(ctx, entry.State),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)

            ' The timestamp is also skipped when its width rounds down to a pixel or less.
            If entry.TimestampText.Length > 0 AndAlso timestampWidth > 1.0F Then
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    entry.TimestampText,
                    timestampRect,
                    dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                    ResolveMutedTextColor(ctx).WithAlpha(154),
                    If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right),
                    False,
                    Nothing,
                    0.6F,
                    18,
                    0,
                    0.75F,
                    Nothing,
                    Nothing)
            End If

            ' Detail lines appear only outside compact mode. They fill from 2 dip under the title
            ' to the bottom of the text area, and they are dimmer for disabled entries.
            If entry.Detail.Length > 0 AndAlso Not _compact Then
                Dim detailRect = New SKRect(textRect.Left, titleRect.Bottom + 2.0F * dpi, textRect.Right, textRect.Bottom)
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    entry.Detail,
                    detailRect,
                    dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
                    ResolveMutedTextColor(ctx).WithAlpha(If(entry.State = DRAVOLIOTimelineItemState.Disabled, CByte(96), CByte(154))),
                    If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                    False,
                    Nothing,
                    0.6F,
                    18,
                    0,
                    0.75F,
                    Nothing,
                    Nothing)
            End If
        End Sub

        Private Sub DrawMarker(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, center As SKPoint, state As DRAVOLIOTimelineItemState, selected As Boolean, dpi As Single)
            ' Current entries and the selected entry get a larger marker of 17 dip instead of 13
            ' dip. The pixel radius never drops below 3.
            Dim markerSize As Single = If(state = DRAVOLIOTimelineItemState.Current OrElse selected, 17.0F, 13.0F)
            Dim radius = Math.Max(3.0F, markerSize * dpi / 2.0F)
            Dim markerColor = ResolveStateColor(ctx, state)
            ' The optional halo is drawn before the marker, so the filled marker ends up on top of
            ' it.
            If DRAVOLIOTimelineVisualPolicy.ShouldDrawActiveMarkerRing(state, selected) Then
                DrawActiveMarkerRing(canvas, ctx, center, markerColor, markerSize, dpi)
            End If

            Using marker = New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = markerColor.WithAlpha(225)
            }
                canvas.DrawCircle(center, radius, marker)
            End Using
            ' A surface-colored outline separates the marker from the rail and the row fill behind
            ' it.
            Using ring = New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 2.0F * dpi),
                .Color = ResolveSurfaceColor(ctx).WithAlpha(190)
            }
                canvas.DrawCircle(center, radius, ring)
            End Using
        End Sub

        Private Sub DrawActiveMarkerRing(canvas As SKCanvas,
                                         ctx As DRAVOLIOThemeContext,
                                         center As SKPoint,
                                         markerColor As SKColor,
                                         markerSizeDip As Single,
                                         dpi As Single)
            ' Ring size comes from the policy based on the marker size. The radius has a 5 px
            ' floor, and the gap width has a 1 px floor.
            Dim ringSizeDip = DRAVOLIOTimelineVisualPolicy.ResolveActiveMarkerRingSizeDip(markerSizeDip)
            Dim markerRadius = Math.Max(5.0F, ringSizeDip * dpi / 2.0F)
            Dim ringGap = Math.Max(1.0F, 2.2F * dpi)

            Using gap = New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveSurfaceColor(ctx).WithAlpha(230)
            }
                ' A surface-colored disk slightly larger than the ring hides the rail behind the
                ' halo before the ring stroke is drawn.
                canvas.DrawCircle(center, markerRadius + ringGap, gap)
            End Using

            Using stroke = New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = ringGap,
                .Color = markerColor.WithAlpha(218)
            }
                canvas.DrawCircle(center, markerRadius, stroke)
            End Using
        End Sub

        Private Sub DrawEmptyRow(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rowRect As SKRect, dpi As Single)
            Dim rect = PixelSnap.SnapRect(rowRect, dpi)
            Using surface = New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveSurfaceColor(ctx).WithAlpha(20)
            }
                canvas.DrawRoundRect(rect, 14.0F * dpi, 14.0F * dpi, surface)
            End Using
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                "No timeline items",
                rect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                ResolveMutedTextColor(ctx).WithAlpha(154),
                TypographyTextPrimitives.TextAlign.Center,
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)
        End Sub

        ''' <summary>
        ''' Hover is recomputed from the hit rectangles of the last paint, and the control repaints
        ''' only when the hovered row changes.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            Dim hit = HitTest(ptPx)
            If _hoveredIndex = hit Then Return
            _hoveredIndex = hit
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only the left button is handled. Other buttons return False and are left to the
            ' host.
            If button <> CInt(MouseButtons.Left) Then Return False
            _pressedIndex = HitTest(ptPx)
            If _pressedIndex >= 0 Then
                InvalidateVisual()
                Return True
            End If
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False
            Dim hit = HitTest(ptPx)
            ' A click counts only when the press and the release land on the same row. Releasing
            ' over a different row or outside the rows clears the press without selecting
            ' anything.
            Dim clicked = hit >= 0 AndAlso hit = _pressedIndex
            _pressedIndex = -1
            If clicked Then
                ' Setting the property raises SelectedIndexChanged only when the row differs from
                ' the current selection, but ItemClicked is raised on every click.
                SelectedIndex = hit
                RaiseItemClickedSafe()
            End If
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            ' Repaints only when there was hover or press state to clear.
            If _hoveredIndex = -1 AndAlso _pressedIndex = -1 Then Return
            _hoveredIndex = -1
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            _hoveredIndex = -1
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Focus loss cancels a pending press, so a later release cannot complete a click, but the
        ''' hover highlight stays.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            ' With no items, no key is consumed, so the host can handle it.
            If _items.Count = 0 Then Return False
            Dim delta = DRAVOLIOTimelineVisualPolicy.ResolveKeyboardSelectionDelta(keyCode, ResolveRightToLeft())
            If delta <> 0 Then
                ' Moves start from index 0 when nothing is selected. For example, with no
                ' selection and a delta of +1, the target is 1 before normalization against the
                ' count.
                SelectedIndex = DRAVOLIOTimelineVisualPolicy.NormalizeSelectedIndex(Math.Max(0, _selectedIndex) + delta, _items.Count)
                Return True
            End If

            Select Case keyCode
                Case Keys.Home
                    SelectedIndex = 0
                    Return True
                Case Keys.End
                    SelectedIndex = _items.Count - 1
                    Return True
                ' Enter and Space are consumed even without a selection, but they raise
                ' ItemClicked only when an item is selected.
                Case Keys.Enter, Keys.Space
                    If _selectedIndex >= 0 Then RaiseItemClickedSafe()
                    Return True
            End Select
            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled, False)
        End Function

        Private Overloads Function HitTest(ptPx As SKPoint) As Integer
            ' An empty list never hits, even though a placeholder rectangle is recorded.
            If _items.Count = 0 Then Return -1
            For i = 0 To _hitRects.Count - 1
                ' Rectangles from a paint before a removal can outnumber the current items, so
                ' indices past the list end are ignored.
                If i >= _items.Count Then Exit For
                Dim r = _hitRects(i)
                ' Edges count as inside. Where two rectangles touch, the lower index wins because
                ' the loop returns the first match.
                If ptPx.X >= r.Left AndAlso ptPx.X <= r.Right AndAlso ptPx.Y >= r.Top AndAlso ptPx.Y <= r.Bottom Then
                    Return i
                End If
            Next
            Return -1
        End Function

        Private Function NormalizeSelection(value As Integer) As Integer
            Return DRAVOLIOTimelineVisualPolicy.NormalizeSelectedIndex(value, _items.Count)
        End Function

        ''' <summary>
        ''' The three raise helpers send exceptions from handlers to the input-boundary silencer
        ''' instead of letting them escape. The state changes made before the raise therefore always
        ''' remain.
        ''' </summary>
        Private Sub RaiseItemsChangedSafe()
            Try
                RaiseEvent ItemsChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTimeline.ItemsChanged", NameOf(RaiseItemsChangedSafe), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\Timeline\DRAVOLIOTimeline.vb", 700)
            End Try
        End Sub

        Private Sub RaiseSelectedIndexChangedSafe()
            Try
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTimeline.SelectedIndexChanged", NameOf(RaiseSelectedIndexChangedSafe), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\Timeline\DRAVOLIOTimeline.vb", 708)
            End Try
        End Sub

        Private Sub RaiseItemClickedSafe()
            Try
                RaiseEvent ItemClicked(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTimeline.ItemClicked", NameOf(RaiseItemClickedSafe), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\Timeline\DRAVOLIOTimeline.vb", 716)
            End Try
        End Sub

        Friend Shared Function CreateTimelineReadinessManifest() As DRAVOLIOTimelineReadinessManifest
            Return DRAVOLIOTimelineReadinessManifest.CreateCurrent()
        End Function

        Private Shared Function NormalizeText(value As String, fallback As String) As String
            Return DRAVOLIOTimelineVisualPolicy.NormalizeText(value, fallback)
        End Function

        Private Shared Function ResolveRightToLeft() As Boolean
            Return DRAVOLIOTimelineVisualPolicy.ResolveTextIsRtl(String.Empty)
        End Function

        Private Shared Function ResolveSurfaceColor(ctx As DRAVOLIOThemeContext) As SKColor
            ' Each color resolver falls back to a fixed color when the theme context or the
            ' relevant theme part is missing, so drawing never depends on a complete theme.
            Return If(ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing, ctx.SurfaceTheme.SurfaceMid, New SKColor(255, 255, 255))
        End Function

        Private Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing, ctx.TextColorTheme.PrimaryText, Values.Color.Text.Primary)
        End Function

        Private Shared Function ResolveMutedTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing, ctx.TextColorTheme.MutedText, SKColors.Gray)
        End Function

        Private Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
            ' The brand color takes priority. The semantic info color is used only when there is
            ' no brand theme.
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return SKColors.DodgerBlue
        End Function

        Private Shared Function ResolveStateColor(ctx As DRAVOLIOThemeContext, state As DRAVOLIOTimelineItemState) As SKColor
            ' With a semantic theme, current and normal entries use the accent color, and disabled
            ' entries use the muted text color.
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Select Case state
                    Case DRAVOLIOTimelineItemState.Completed
                        Return ctx.SemanticTheme.Success
                    Case DRAVOLIOTimelineItemState.Current
                        Return ResolveAccentColor(ctx)
                    Case DRAVOLIOTimelineItemState.Warning
                        Return ctx.SemanticTheme.Warning
                    Case DRAVOLIOTimelineItemState.Error
                        Return ctx.SemanticTheme.Danger
                    Case DRAVOLIOTimelineItemState.Disabled
                        Return ResolveMutedTextColor(ctx)
                    Case Else
                        Return ResolveAccentColor(ctx)
                End Select
            End If

            ' Without a semantic theme, fixed colors are used, so current and normal entries are
            ' blue even when a brand theme exists.
            Select Case state
                Case DRAVOLIOTimelineItemState.Completed
                    Return SKColors.SeaGreen
                Case DRAVOLIOTimelineItemState.Warning
                    Return SKColors.Goldenrod
                Case DRAVOLIOTimelineItemState.Error
                    Return SKColors.IndianRed
                Case DRAVOLIOTimelineItemState.Disabled
                    Return SKColors.Gray
                Case Else
                    Return SKColors.DodgerBlue
            End Select
        End Function

        Private Shared Function ResolveItemTextColor(ctx As DRAVOLIOThemeContext, state As DRAVOLIOTimelineItemState) As SKColor
            ' Disabled entries use muted text at alpha 96, the same dimming used for their detail
            ' line.
            Return If(state = DRAVOLIOTimelineItemState.Disabled,
                ResolveMutedTextColor(ctx).WithAlpha(96),
                ResolvePrimaryTextColor(ctx).WithAlpha(226))
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Repeated Dispose calls return at once, so base disposal runs only once.
            If _disposedLocal Then Return
            _disposedLocal = True
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Entries are immutable once created, and their texts and state are normalized at
        ''' construction. Changing an entry means removing it and adding a new one.
        ''' </summary>
        Private NotInheritable Class TimelineEntry
            Friend Sub New(title As String, detail As String, timestampText As String, state As DRAVOLIOTimelineItemState)
                ' A missing title becomes "Timeline item", while detail and timestamp fall back to
                ' empty, which hides them in DrawTimelineItem.
                _Title = NormalizeText(title, "Timeline item")
                _Detail = NormalizeText(detail, String.Empty)
                _TimestampText = NormalizeText(timestampText, String.Empty)
                ' The state goes through the policy, so values outside the known states are mapped
                ' before any color or marker choice uses them.
                _State = DRAVOLIOTimelineVisualPolicy.NormalizeState(state)
            End Sub

            Friend ReadOnly Property Title As String
            Friend ReadOnly Property Detail As String
            Friend ReadOnly Property TimestampText As String
            Friend ReadOnly Property State As DRAVOLIOTimelineItemState
        End Class

    End Class

End Namespace
