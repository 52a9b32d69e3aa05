Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports SkiaSharp

Namespace Components


    Partial Public NotInheritable Class DRAVOLIOMasterDetailView

        ''' <summary>
        ''' Step order matters. Hits are cleared before rows are drawn, pane rects are resolved
        ''' before drawing, and the motion overlay reads the hits recorded by the master pane.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, pixelBounds As SKRect)
            ' Only rows actually drawn in this frame become hit targets.
            _hits.Clear()
            ' These checks come after the hit list is cleared, so a frame that exits here leaves
            ' no hit targets and pointer presses find no row.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1 OrElse pixelBounds.Height <= 1 Then Return
            ' _lastDpi keeps the scale of the latest draw available after the frame ends.
            Dim dpi As Single = General.PixelSnap.SafeDpi(ctx.Dpi)
            _lastDpi = dpi
            Dim rect As SKRect = General.PixelSnap.SnapRect(pixelBounds, dpi)
            If rect.Width <= 1 OrElse rect.Height <= 1 Then Return
            ' The layout plan is rebuilt every frame from the theme, the snapped bounds and
            ' SizeIntent, so a resize or theme change takes effect on the next draw.
            Dim plan As DRAVOLIOMasterDetailViewLayoutPlan = DRAVOLIOMasterDetailViewLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, rect, SizeIntent, DRAVOLIOMasterDetailViewLayoutPlan.Thresholds))
            ' The card surface goes first, so every pane and text drawn after it sits on top.
            _primitives.DrawCardSurface(canvas, ctx, rect, dpi, ArchitectureContract, Theming.DRAVOLIOCardVisualStyle.Secondary)

            ' The stored content rectangle also decides whether OnMouseDown consumes a press that
            ' misses every row.
            _contentRect = General.PixelSnap.SnapRect(Inset(rect, plan.ContentInsetPx), dpi)
            If _contentRect.Width <= 1 OrElse _contentRect.Height <= 1 Then Return
            ' The reading direction is resolved once per frame and passed down, so all parts
            ' mirror together.
            Dim isRtl As Boolean = DRAVOLIOMasterDetailViewPolicy.ResolveRightToLeft()
            Dim accent As SKColor = DRAVOLIOMasterDetailViewPolicy.ResolveAccentColor(ctx)

            ' The header is drawn at the top of the content rect. ResolvePaneRects then subtracts
            ' the same header height and gap to place the body below it.
            DrawHeader(canvas, ctx, _contentRect, dpi, plan, isRtl)
            ' The resulting _masterRect and _detailRect also drive wheel handling between frames.
            ResolvePaneRects(_contentRect, dpi, plan, isRtl)
            ' Drawing the master pane refreshes _lastVisibleCount and the hit list, which the
            ' overlay and later input read.
            DrawMasterPane(canvas, ctx, _masterRect, dpi, plan, accent, isRtl)
            ' Drawn after the master rows so it sits on top, and before the detail pane.
            DrawSelectionMotionOverlay(canvas, dpi, plan, accent, isRtl)
            ' The detail pane reads the selection after the master pane has clamped it.
            DrawDetailPane(canvas, ctx, _detailRect, dpi, plan, accent, isRtl)
            ' The connector only makes sense side by side, so stacked layouts skip it.
            If Not plan.IsStacked Then DrawSelectionConnector(canvas, _masterRect, _detailRect, dpi, plan, accent, isRtl)
            ' The footer is drawn in the band that ResolvePaneRects reserved at the bottom of the
            ' content.
            DrawFooter(canvas, ctx, _contentRect, dpi, plan, isRtl)
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, content As SKRect, dpi As Single, plan As DRAVOLIOMasterDetailViewLayoutPlan, isRtl As Boolean)
            ' Nothing is drawn when the plan hides the header or its band is one pixel or less.
            If plan Is Nothing OrElse plan.ShowHeader = False OrElse plan.HeaderHeightPx <= 1.0F Then Return
            Dim titleRect As SKRect = New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
            Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, titleRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Title, DRAVOLIOMasterDetailViewPolicy.ResolvePrimaryTextColor(ctx), If(isRtl, Values.TypographyTextPrimitives.TextAlign.Right, Values.TypographyTextPrimitives.TextAlign.Left))

            If plan.ShowHeaderSummary Then
                ' The summary takes at most 45% of the header. For example, a 600 px header with a
                ' 320 px summary width gives 270 px.
                Dim summaryWidth As Single = Math.Min(plan.SummaryWidthPx, titleRect.Width * 0.45F)
                If summaryWidth > 1.0F Then
                    ' The summary sits on the trailing side, opposite the title's alignment, so in
                    ' right-to-left layouts it is at the left edge.
                    Dim summaryRect As SKRect = If(isRtl, New SKRect(titleRect.Left, titleRect.Top, titleRect.Left + summaryWidth, titleRect.Bottom), New SKRect(titleRect.Right - summaryWidth, titleRect.Top, titleRect.Right, titleRect.Bottom))
                    Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, SummaryText, summaryRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOMasterDetailViewPolicy.ResolveMutedTextColor(ctx), If(isRtl, Values.TypographyTextPrimitives.TextAlign.Left, Values.TypographyTextPrimitives.TextAlign.Right))
                End If
            End If
        End Sub

        Private Sub DrawMasterPane(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, rect As SKRect, dpi As Single, plan As DRAVOLIOMasterDetailViewLayoutPlan, accent As SKColor, isRtl As Boolean)
            If plan Is Nothing Then Return
            ' Alpha 18 makes the master background slightly fainter than the detail pane's 22.
            DrawPaneBackground(canvas, rect, dpi, plan, accent, 18)
            If _items.Count = 0 Then
                ' With no items the method returns before recording hits or updating
                ' _lastVisibleCount, so the count cached by the last populated draw stays.
                Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, ResolveMasterEmptyText(), Inset(rect, plan.ItemPaddingPx), dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOMasterDetailViewPolicy.ResolveMutedTextColor(ctx).WithAlpha(132), Values.TypographyTextPrimitives.TextAlign.Center)
                Return
            End If
            ' Runs during draw so indices stay in range even if the items changed without a
            ' refresh.
            _selectedIndex = DRAVOLIOMasterDetailViewPolicy.ClampIndex(_selectedIndex, _items.Count)
            ' Captured so that a change in visible count can be detected after the recalculation
            ' below.
            Dim previousVisibleCount As Integer = _lastVisibleCount
            Dim itemHeight As Single = plan.ItemHeightPx
            Dim gap As Single = plan.ItemGapPx
            ' Rows are laid out inside the pane padding, and the visible count is computed from
            ' this inner height.
            Dim listRect As SKRect = Inset(rect, plan.PanePaddingPx)
            ' Rows that fit are floor((height + gap) / (row + gap)), because the last row has no
            ' trailing gap. For example, 300 px with 40 px rows and 4 px gaps gives floor(304 /
            ' 44) = 6.
            Dim calculatedVisibleCount As Integer = Math.Max(1, CInt(Math.Floor((listRect.Height + gap) / System.Math.Max(1.0F, itemHeight + gap))))
            ' Cached for paging, wheel limits and scroll-into-view until the next draw. Never more
            ' than MaxVisibleItems.
            _lastVisibleCount = Math.Min(plan.MaxVisibleItems, calculatedVisibleCount)
            ' A new visible count brings the selection back into view; otherwise the top row is
            ' only clamped, so a wheel scroll stays.
            If _lastVisibleCount <> previousVisibleCount Then
                ' NormalizeViewState moves the top so the selected row fits the new row count.
                NormalizeViewState()
            Else
                ' With an unchanged count only the range is enforced. For example, top 15 with 20
                ' items and 7 visible becomes 13.
                _topIndex = Math.Max(0, Math.Min(_topIndex, ResolveMasterViewportMaxTop()))
            End If
            ' Counts the rows left from the top. For example, 10 items, top 6 and 7 visible give 4
            ' rows.
            Dim visibleCount As Integer = Math.Min(_lastVisibleCount, _items.Count - _topIndex)
            If visibleCount > 0 Then
                For row As Integer = 0 To visibleCount - 1
                    Dim index As Integer = _topIndex + row
                    ' Each row starts one row height plus one gap below the previous one. With 40
                    ' px rows and 4 px gaps, row 2 starts 88 px below the list top.
                    Dim itemTop As Single = listRect.Top + row * (itemHeight + gap)
                    ' Allows half a dip of overflow before a partly fitting row is dropped.
                    If itemTop + itemHeight > listRect.Bottom + (0.5F * dpi) Then Exit For
                    ' Snapping aligns row edges to whole pixels, and this snapped rect is both
                    ' painted and recorded as the hit target.
                    Dim itemRect As SKRect = General.PixelSnap.SnapRect(New SKRect(listRect.Left, itemTop, listRect.Right, itemTop + itemHeight), dpi)
                    DrawMasterItem(canvas, ctx, itemRect, index, dpi, plan, accent, isRtl)
                Next
            End If
        End Sub

        Private Sub DrawMasterItem(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, rect As SKRect, index As Integer, dpi As Single, plan As DRAVOLIOMasterDetailViewLayoutPlan, accent As SKColor, isRtl As Boolean)
            ' The caller passes only indices from the top index to the top plus the visible count,
            ' all inside the list.
            Dim item As MasterDetailItemState = _items(index)
            ' While the selection animates, the target row's own fill is hidden so the moving
            ' overlay is the only highlight.
            Dim selected As Boolean = index = _selectedIndex AndAlso Not ShouldSuppressSelectionFill(index)
            ' Hover and press indices come from the input handlers and are -1 when no row has
            ' them.
            Dim hovered As Boolean = index = _hoverIndex
            Dim pressed As Boolean = index = _pressedIndex
            ' Later assignments win, so pressed shows over hovered, and hovered over selected.
            Dim fillColor As SKColor = accent.WithAlpha(12)
            ' Alphas are 12 for the base, 70 for selected, 36 for hovered and 54 for pressed, so a
            ' hovered selected row shows the lighter hover fill.
            If selected Then fillColor = accent.WithAlpha(70)
            If hovered Then fillColor = accent.WithAlpha(36)
            If pressed Then fillColor = accent.WithAlpha(54)
            ' Each paint is disposed by its Using block as soon as its shape is drawn.
            Using fillPaint As SKPaint = New SKPaint()
                fillPaint.IsAntialias = True
                fillPaint.Style = SKPaintStyle.Fill
                fillPaint.Color = fillColor
                canvas.DrawRoundRect(rect, plan.ItemRadiusPx, plan.ItemRadiusPx, fillPaint)
            End Using
            ' The border and accent bar follow the same suppression as the fill, so the row the
            ' motion overlay is moving toward shows no second highlight.
            If selected Then
                Using borderPaint As SKPaint = New SKPaint()
                    borderPaint.IsAntialias = True
                    borderPaint.Style = SKPaintStyle.Stroke
                    ' The stroke is at least one pixel wide, so it stays visible at scales below
                    ' 1.0.
                    borderPaint.StrokeWidth = Math.Max(1.0F, dpi)
                    borderPaint.Color = accent.WithAlpha(116)
                    canvas.DrawRoundRect(rect, plan.ItemRadiusPx, plan.ItemRadiusPx, borderPaint)
                End Using
                ' Accent bar on the leading edge: left in left-to-right, right in right-to-left.
                ' It is 2 dip wide and inset 10 dip top and bottom.
                Dim accentRect As SKRect = If(isRtl, New SKRect(rect.Right - 4.0F * dpi, rect.Top + 10.0F * dpi, rect.Right - 2.0F * dpi, rect.Bottom - 10.0F * dpi), New SKRect(rect.Left + 2.0F * dpi, rect.Top + 10.0F * dpi, rect.Left + 4.0F * dpi, rect.Bottom - 10.0F * dpi))
                Using accentPaint As SKPaint = New SKPaint()
                    accentPaint.IsAntialias = True
                    accentPaint.Style = SKPaintStyle.Fill
                    accentPaint.Color = accent.WithAlpha(230)
                    canvas.DrawRoundRect(accentRect, 2.0F * dpi, 2.0F * dpi, accentPaint)
                End Using
            End If

            Dim padding As Single = plan.ItemPaddingPx
            ' At dpi 1 and chrome scale 1, the title band spans 7 to 30 px below the row top. Its
            ' top offset is never under 3 dip, and its bottom never passes the row height.
            Dim titleRect As SKRect = New SKRect(rect.Left + padding, rect.Top + Math.Max(3.0F * dpi, 7.0F * plan.ResponsiveProfile.ChromeScale * dpi), rect.Right - padding, rect.Top + Math.Min(rect.Height, 30.0F * plan.ResponsiveProfile.ChromeScale * dpi))
            ' The subtitle fills from just under the title to a bottom inset of at least 2 dip, so
            ' its height shrinks with the row.
            Dim subtitleRect As SKRect = New SKRect(rect.Left + padding, titleRect.Bottom + 2.0F * plan.ResponsiveProfile.GapScale * dpi, rect.Right - padding, rect.Bottom - Math.Max(2.0F * dpi, 5.0F * plan.ResponsiveProfile.GapScale * dpi))
            Dim itemAlign As Values.TypographyTextPrimitives.TextAlign = If(isRtl, Values.TypographyTextPrimitives.TextAlign.Right, Values.TypographyTextPrimitives.TextAlign.Left)
            Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Title, titleRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOMasterDetailViewPolicy.ResolvePrimaryTextColor(ctx), itemAlign)
            ' Subtitles are drawn only when their band exceeds 6 dip, so short rows show the title
            ' alone.
            If plan.ShowItemSubtitle AndAlso subtitleRect.Height > (6.0F * dpi) Then Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Subtitle, subtitleRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOMasterDetailViewPolicy.ResolveMutedTextColor(ctx), itemAlign)
            ' The badge is drawn after the text, on the trailing side of the same row.
            If plan.ShowBadges Then DrawBadge(canvas, ctx, rect, item.BadgeText, dpi, plan, accent, isRtl)
            ' Recorded after drawing, using the snapped rectangle that was painted.
            _hits.Add(New MasterDetailItemHit(index, rect))
        End Sub

        Private Sub DrawBadge(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, itemRect As SKRect, text As String, dpi As Single, plan As DRAVOLIOMasterDetailViewLayoutPlan, accent As SKColor, isRtl As Boolean)
            ' Blank or whitespace-only badge text draws nothing.
            If String.IsNullOrWhiteSpace(text) Then Return
            ' Width is estimated from the character count: 7 dip per character times content
            ' scale, plus 18 dip of chrome, then clamped. For example, "New" at dpi 1 and scale 1
            ' gives 21 + 18 = 39 before the clamp.
            Dim badgeWidth As Single = Math.Min(plan.BadgeMaxWidthPx, Math.Max(plan.BadgeMinWidthPx, text.Length * 7.0F * dpi * plan.ResponsiveProfile.ContentScale + 18.0F * dpi * plan.ResponsiveProfile.ChromeScale))
            ' Badge on the trailing side, 10 dip from the edge, with a fixed 22 dip height.
            Dim badgeRect As SKRect = If(isRtl, New SKRect(itemRect.Left + 10.0F * dpi, itemRect.Top + 9.0F * dpi, itemRect.Left + 10.0F * dpi + badgeWidth, itemRect.Top + 31.0F * dpi), New SKRect(itemRect.Right - 10.0F * dpi - badgeWidth, itemRect.Top + 9.0F * dpi, itemRect.Right - 10.0F * dpi, itemRect.Top + 31.0F * dpi))
            Using badgePaint As SKPaint = New SKPaint()
                badgePaint.IsAntialias = True
                badgePaint.Style = SKPaintStyle.Fill
                badgePaint.Color = accent.WithAlpha(58)
                ' A corner radius of 11 dip is half the 22 dip height, which gives a pill shape.
                canvas.DrawRoundRect(badgeRect, 11.0F * dpi, 11.0F * dpi, badgePaint)
            End Using
            ' Badge text is centered whatever the reading direction.
            Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, badgeRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOMasterDetailViewPolicy.ResolvePrimaryTextColor(ctx), Values.TypographyTextPrimitives.TextAlign.Center)
        End Sub

        Private Sub DrawDetailPane(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, rect As SKRect, dpi As Single, plan As DRAVOLIOMasterDetailViewLayoutPlan, accent As SKColor, isRtl As Boolean)
            If plan Is Nothing Then Return
            ' The detail background is drawn even when there is no selection.
            DrawPaneBackground(canvas, rect, dpi, plan, accent, 22)
            ' All detail content below is laid out inside this padded rect.
            Dim detailRect As SKRect = Inset(rect, plan.DetailPaddingPx)
            ' With no valid selection, every hosted control is hidden and the empty or error
            ' message is shown instead.
            If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then
                ' Hosted controls are hidden before the message is drawn, so none of them stay
                ' over the empty text.
                HideAllHostedDetailContent()
                Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, ResolveDetailEmptyText(), detailRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOMasterDetailViewPolicy.ResolveMutedTextColor(ctx).WithAlpha(132), Values.TypographyTextPrimitives.TextAlign.Center)
                Return
            End If
            Dim item As MasterDetailItemState = _items(_selectedIndex)
            Dim detailAlign As Values.TypographyTextPrimitives.TextAlign = If(isRtl, Values.TypographyTextPrimitives.TextAlign.Right, Values.TypographyTextPrimitives.TextAlign.Left)
            ' cursorY walks down the pane, and each band advances it by its height plus a scaled
            ' gap.
            Dim cursorY As Single = detailRect.Top
            If plan.ShowDetailEyebrow Then
                ' The eyebrow band is 22 dip times the chrome scale.
                Dim eyebrowRect As SKRect = New SKRect(detailRect.Left, cursorY, detailRect.Right, cursorY + 22.0F * dpi * plan.ResponsiveProfile.ChromeScale)
                Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Detail preview", eyebrowRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOMasterDetailViewPolicy.ResolveMutedTextColor(ctx), detailAlign)
                cursorY = eyebrowRect.Bottom + 3.0F * dpi * plan.ResponsiveProfile.GapScale
            End If
            ' The title band is 36 dip times the chrome scale and is drawn whenever an item is
            ' selected.
            Dim titleRectActual As SKRect = New SKRect(detailRect.Left, cursorY, detailRect.Right, cursorY + 36.0F * dpi * plan.ResponsiveProfile.ChromeScale)
            Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.DetailTitle, titleRectActual, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Heading, DRAVOLIOMasterDetailViewPolicy.ResolvePrimaryTextColor(ctx), detailAlign)
            cursorY = titleRectActual.Bottom + 3.0F * dpi * plan.ResponsiveProfile.GapScale
            If plan.ShowDetailSubtitle Then
                ' The subtitle band is 24 dip scaled, and it is followed by the plan's detail gap
                ' rather than the 3 dip gap.
                Dim subtitleRect As SKRect = New SKRect(detailRect.Left, cursorY, detailRect.Right, cursorY + 24.0F * dpi * plan.ResponsiveProfile.ChromeScale)
                Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Subtitle, subtitleRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOMasterDetailViewPolicy.ResolveMutedTextColor(ctx), detailAlign)
                cursorY = subtitleRect.Bottom + plan.DetailGapPx
            End If
            ' The action strip takes a fixed band at the bottom, and detail text stops above it.
            Dim detailTextBottom As Single = If(plan.ShowDetailActions, detailRect.Bottom - plan.DetailActionHeightPx, detailRect.Bottom)
            ' If the bands above push cursorY past detailTextBottom, this rect has no positive
            ' height and DrawDetailTextLines draws nothing.
            DrawDetailTextLines(canvas, ctx, item.DetailText, New SKRect(detailRect.Left, cursorY, detailRect.Right, detailTextBottom), dpi, plan, detailAlign)
            If plan.ShowDetailActions Then
                Dim actionTop As Single = detailRect.Bottom - plan.DetailActionHeightPx
                Dim actionStrip As SKRect = New SKRect(detailRect.Left, actionTop, detailRect.Right, detailRect.Bottom)
                ' The strip receives the item so it can show the item's key and badge.
                DrawDetailActionStrip(canvas, ctx, actionStrip, dpi, plan, accent, item, isRtl)
            End If
            ' The selected item's hosted control gets the same rectangle as the detail text. Every
            ' other hosted control is hidden.
            PlaceMasterDetailHostedDetailContent(item.Key, New SKRect(detailRect.Left, cursorY, detailRect.Right, detailTextBottom), dpi, True)
        End Sub

        ''' <summary>
        ''' The connector's y offset is the smaller of half the master height and 0.7 of a row
        ''' height. For example, a 300 px pane with 40 px rows puts it 28 px below the top.
        ''' </summary>
        Private Sub DrawSelectionConnector(canvas As SKCanvas, master As SKRect, detail As SKRect, dpi As Single, plan As DRAVOLIOMasterDetailViewLayoutPlan, accent As SKColor, isRtl As Boolean)
            ' Nothing is drawn without a selection or when either pane rect is empty.
            If _selectedIndex < 0 OrElse master.IsEmpty OrElse detail.IsEmpty Then Return
            ' The connector sits at a fixed height near the top of the master pane and does not
            ' follow the selected row.
            Dim y As Single = master.Top + Math.Min(master.Height * 0.5F, plan.ItemHeightPx * 0.7F)
            ' The line runs from the master pane's inner edge to the facing edge of the detail
            ' pane, spanning the pane gap. In right-to-left layouts both edges are mirrored.
            Dim startX As Single = If(isRtl, master.Left, master.Right)
            Dim endX As Single = If(isRtl, detail.Right, detail.Left)
            Using connectorPaint As SKPaint = New SKPaint()
                connectorPaint.IsAntialias = True
                connectorPaint.Style = SKPaintStyle.Stroke
                connectorPaint.StrokeWidth = Math.Max(1.0F, dpi)
                ' The low alpha of 44 keeps the line a faint cue.
                connectorPaint.Color = accent.WithAlpha(44)
                canvas.DrawLine(startX, y, endX, y, connectorPaint)
            End Using
        End Sub

        Private Sub DrawDetailActionStrip(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, rect As SKRect, dpi As Single, plan As DRAVOLIOMasterDetailViewLayoutPlan, accent As SKColor, item As MasterDetailItemState, isRtl As Boolean)
            Dim textAlign As Values.TypographyTextPrimitives.TextAlign = If(isRtl, Values.TypographyTextPrimitives.TextAlign.Right, Values.TypographyTextPrimitives.TextAlign.Left)
            ' The key label takes up to 55% of the strip or 250 dip scaled, whichever is smaller.
            Dim keyWidth As Single = Math.Min(rect.Width * 0.55F, 250.0F * dpi * plan.ResponsiveProfile.ContentScale)
            ' The key label sits on the leading side, opposite the chips.
            Dim keyRect As SKRect = If(isRtl, New SKRect(rect.Right - keyWidth, rect.Top, rect.Right, rect.Bottom), New SKRect(rect.Left, rect.Top, rect.Left + keyWidth, rect.Bottom))
            Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Key: " & item.Key, keyRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOMasterDetailViewPolicy.ResolveMutedTextColor(ctx), textAlign)
            ' The chip width is fixed at 62 dip times the chrome scale. The height is 24 dip
            ' scaled but never taller than the strip.
            Dim chipWidth As Single = 62.0F * dpi * plan.ResponsiveProfile.ChromeScale
            Dim chipHeight As Single = Math.Min(rect.Height, 24.0F * dpi * plan.ResponsiveProfile.ChromeScale)
            ' The first chip sits on the trailing edge, and the second sits 8 dip further toward
            ' the center.
            Dim firstChip As SKRect = If(isRtl, New SKRect(rect.Left, rect.MidY - chipHeight * 0.5F, rect.Left + chipWidth, rect.MidY + chipHeight * 0.5F), New SKRect(rect.Right - chipWidth, rect.MidY - chipHeight * 0.5F, rect.Right, rect.MidY + chipHeight * 0.5F))
            ' Each chip is centered vertically on the strip.
            Dim secondChip As SKRect = If(isRtl, New SKRect(firstChip.Right + 8.0F * dpi, firstChip.Top, firstChip.Right + 8.0F * dpi + chipWidth, firstChip.Bottom), New SKRect(firstChip.Left - 8.0F * dpi - chipWidth, firstChip.Top, firstChip.Left - 8.0F * dpi, firstChip.Bottom))
            ' The first chip always reads "Open".
            DrawDetailChip(canvas, ctx, firstChip, dpi, accent, "Open")
            ' Shows "Ready" when the item has no badge text.
            DrawDetailChip(canvas, ctx, secondChip, dpi, accent, If(item.BadgeText.Length = 0, "Ready", item.BadgeText))
        End Sub

        Private Sub DrawDetailChip(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, rect As SKRect, dpi As Single, accent As SKColor, text As String)
            ' A chip one pixel or less in either dimension is skipped, text included.
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
            Using chipPaint As SKPaint = New SKPaint()
                chipPaint.IsAntialias = True
                chipPaint.Style = SKPaintStyle.Fill
                chipPaint.Color = accent.WithAlpha(34)
                ' A radius of half the chip height gives fully rounded ends.
                canvas.DrawRoundRect(rect, rect.Height * 0.5F, rect.Height * 0.5F, chipPaint)
            End Using
            Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, rect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOMasterDetailViewPolicy.ResolvePrimaryTextColor(ctx), Values.TypographyTextPrimitives.TextAlign.Center)
        End Sub

        Private Sub DrawDetailTextLines(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, text As String, rect As SKRect, dpi As Single, plan As DRAVOLIOMasterDetailViewLayoutPlan, align As Values.TypographyTextPrimitives.TextAlign)
            ' Returns when the space left under the header bands is one pixel or less.
            If rect.Height <= 1.0F Then Return
            ' Wraps at 78 characters and keeps at most MaxDetailLines lines.
            Dim lines As List(Of String) = DRAVOLIOMasterDetailViewPolicy.SplitDetailLines(DRAVOLIOMasterDetailViewPolicy.NormalizeDetailText(text), 78, plan.MaxDetailLines)
            For i As Integer = 0 To lines.Count - 1
                ' Line i spans from i to i + 1 line heights below the top. With 20 px lines, the
                ' third line covers 40 to 60 px.
                Dim lineRect As SKRect = New SKRect(rect.Left, rect.Top + i * plan.DetailLineHeightPx, rect.Right, rect.Top + (i + 1) * plan.DetailLineHeightPx)
                ' Lines that start below the available area are not drawn.
                If lineRect.Top >= rect.Bottom Then Exit For
                ' Detail text uses the primary color at alpha 218, slightly softer than the
                ' titles.
                Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, lines(i), lineRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOMasterDetailViewPolicy.ResolvePrimaryTextColor(ctx).WithAlpha(218), align)
            Next
        End Sub

        Private Sub DrawFooter(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, content As SKRect, dpi As Single, plan As DRAVOLIOMasterDetailViewLayoutPlan, isRtl As Boolean)
            ' The footer follows the same visibility rule as the header.
            If plan Is Nothing OrElse plan.ShowFooter = False OrElse plan.FooterHeightPx <= 1.0F Then Return
            ' The footer band is anchored to the bottom of the content rect.
            Dim footerRect As SKRect = New SKRect(content.Left, content.Bottom - plan.FooterHeightPx, content.Right, content.Bottom)
            ' The footer text is fixed, and only its alignment mirrors.
            Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Visual master/detail surface only • application owns data, routing, and actions", footerRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOMasterDetailViewPolicy.ResolveMutedTextColor(ctx), If(isRtl, Values.TypographyTextPrimitives.TextAlign.Right, Values.TypographyTextPrimitives.TextAlign.Left))
        End Sub

        ''' <summary>
        ''' Skips panes too small to draw. The border is drawn after the fill so it stays visible.
        ''' </summary>
        Private Sub DrawPaneBackground(canvas As SKCanvas, rect As SKRect, dpi As Single, plan As DRAVOLIOMasterDetailViewLayoutPlan, accent As SKColor, alpha As Byte)
            ' ResolvePaneRects sets both pane rects to empty when the body is too small, so this
            ' check skips them.
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
            ' Without a plan, the radius falls back to 18 dip.
            Dim radius As Single = If(plan Is Nothing, 18.0F * dpi, plan.PaneRadiusPx)
            Using backgroundPaint As SKPaint = New SKPaint()
                backgroundPaint.IsAntialias = True
                backgroundPaint.Style = SKPaintStyle.Fill
                ' The alpha argument sets the pane tint, so the master and detail panes can differ
                ' while sharing the accent color.
                backgroundPaint.Color = accent.WithAlpha(alpha)
                canvas.DrawRoundRect(rect, radius, radius, backgroundPaint)
            End Using
            Using borderPaint As SKPaint = New SKPaint()
                borderPaint.IsAntialias = True
                borderPaint.Style = SKPaintStyle.Stroke
                borderPaint.StrokeWidth = Math.Max(1.0F, dpi)
                ' The border uses alpha 46 for both panes.
                borderPaint.Color = accent.WithAlpha(46)
                canvas.DrawRoundRect(rect, radius, radius, borderPaint)
            End Using
        End Sub

    End Class

End Namespace
