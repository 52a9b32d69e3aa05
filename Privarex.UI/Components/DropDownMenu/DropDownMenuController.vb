Imports SkiaSharp
Imports Privarex.UI.General

Namespace Components.DropDownMenu

    ''' <summary>
    ''' Pure-logic controller for the multi-level cascading DropDownMenu.
    ''' <para/>
    ''' Owns:
    ''' <list type="bullet">
    '''   <item>Per-frame layout computation (PanelRects + LevelRows + LevelContentHeightsPx),
    '''         anchored below the trigger rect and clamped to the viewport.</item>
    '''   <item>Hit-testing helpers used by the responder and tests
    '''         (panels, sub-menu bridge zones, row index per panel).</item>
    '''   <item>Scroll application + clamping into <see cref="DropDownMenuState.SetScrollOffsetPx"/>.</item>
    '''   <item>Keyboard-driven auto-scroll via <see cref="EnsureRowVisible"/>.</item>
    '''   <item>Sub-menu bridge hit-zone helper used by the interaction layer.</item>
    ''' </list>
    ''' <para/>
    ''' Does NOT perform state mutations of the open path or hover state;
    ''' those rules live in <c>DropDownMenuResponder</c>. Layout is independent
    ''' of the state's hover path so it stays correct while the pointer jumps
    ''' across panels.
    ''' </summary>
    Friend NotInheritable Class DropDownMenuController

        '----------------------------------------------------------------------
        ' UpdateLayout
        '   Entry point invoked from the responder before any pointer
        '   hit-test. Idempotent: clears the layout slots then refills them
        '   with the currently visible path so per-level scroll offsets are
        '   preserved for levels that remain visible.
        '----------------------------------------------------------------------
        Friend Sub UpdateLayout(m As DropDownMenuState, viewportBoundsPx As SKRect, dpi As Single)
            ' A missing state leaves nothing to lay out, and the layout lists are left untouched.
            If m Is Nothing Then Exit Sub
            dpi = PixelSnap.SafeDpi(dpi)

            ' These are cleared before any early exit. A closed menu, missing model or degenerate
            ' anchor therefore leaves no stale rects, and every hit-test reports -1.
            m.PanelRects.Clear()
            m.LevelRows.Clear()
            m.LevelContentHeightsPx.Clear()

            If Not m.IsOpen Then
                m.TrimLayoutLevels(0)
                Exit Sub
            End If

            If m.Model Is Nothing OrElse m.Model.Root Is Nothing Then
                m.TrimLayoutLevels(0)
                Exit Sub
            End If

            Dim anchor As SKRect = m.AnchorRectPx
            ' An anchor of one pixel or less in either dimension counts as absent, so no panel is
            ' placed.
            If anchor.IsEmpty OrElse anchor.Width <= 1.0F OrElse anchor.Height <= 1.0F Then
                m.TrimLayoutLevels(0)
                Exit Sub
            End If

            Dim panelPaddingY As Single = 6.0F * dpi
            Dim panelPaddingX As Single = 9.0F * dpi
            Dim panelGap As Single = 4.0F * dpi
            Dim submenuOverlap As Single = Math.Max(1.0F * dpi, 3.0F * dpi)
            Dim submenuInset As Single = Math.Max(1.0F * dpi, 2.0F * dpi)

            Dim currentModelNode As DRAVOLIODropDownMenuNode = m.Model.Root
            Dim previousPanelRect As SKRect = SKRect.Empty
            Dim previousPanelRows As List(Of DRAVOLIODropDownMenuNode) = Nothing
            Dim level As Integer = 0

            Do
                Dim rows As List(Of DRAVOLIODropDownMenuNode) = m.GetRowsForNode(currentModelNode)
                m.LevelRows.Add(rows)
                m.EnsureScrollLevel(level)

                Dim contentHeight As Single = MeasurePanelContentHeightPx(rows, dpi)
                Dim visibleContentHeight As Single = ResolveVisibleContentHeightPx(viewportBoundsPx, contentHeight, dpi)
                m.LevelContentHeightsPx.Add(contentHeight)

                Dim panelHeight As Single = panelPaddingY * 2.0F + visibleContentHeight
                Dim panelWidth As Single = MeasurePanelWidthPx(rows, dpi, panelPaddingX)
                Dim panelLeft As Single
                Dim panelTop As Single

                If level = 0 Then
                    panelLeft = anchor.Left
                    panelTop = anchor.Bottom + panelGap
                Else
                    ' Inset and overlap net out to +1*dpi, so at dpi 1 the child starts one pixel
                    ' right of the parent. It is always placed to the right first and only the
                    ' viewport clamp can flip it.
                    panelLeft = previousPanelRect.Right - submenuInset + submenuOverlap
                    panelTop = previousPanelRect.Top
                    Dim openIdxAtPrev As Integer = GetOpenIndex(m, level - 1)
                    ' In the formula below the padY terms cancel, so the child's top sits at the
                    ' open row's top minus the parent's scroll. For example, open row 3 with no
                    ' separators at dpi 1 and parent scroll 20 gives prev.Top + 84 - 20 = prev.Top
                    ' + 64. If the open index is out of range, the child keeps the parent's top.
                    If previousPanelRows IsNot Nothing AndAlso openIdxAtPrev >= 0 AndAlso openIdxAtPrev < previousPanelRows.Count Then
                        ' align sub-menu top with anchor row top minus padding
                        panelTop = previousPanelRect.Top + panelPaddingY + GetRowTopOffsetPx(previousPanelRows, openIdxAtPrev, dpi) - m.GetScrollOffsetPx(level - 1) - panelPaddingY
                    End If
                End If

                Dim panelRect As New SKRect(panelLeft, panelTop, panelLeft + panelWidth, panelTop + panelHeight)
                panelRect = ClampPanelToViewport(panelRect, viewportBoundsPx, anchor, level, previousPanelRect, panelWidth, panelHeight, dpi)
                ' Snapping happens after clamping, so the stored rect that hit-testing reads has
                ' no fractional edges left by the clamp.
                panelRect = PixelSnap.SnapRectHalf(panelRect)
                m.PanelRects.Add(panelRect)

                ' Scroll offsets carry over from the previous layout, while the panel may now be
                ' shorter or hold fewer rows. Each level is re-clamped against its new rect before
                ' the next level reads that offset for alignment.
                ClampScrollForLevel(m, level, panelRect, dpi)

                Dim openIdx As Integer = GetOpenIndex(m, level)
                ' Descent stops at the first level whose open row is missing, out of range or not
                ' a SubMenu. That level is the last panel.
                If rows Is Nothing OrElse openIdx < 0 OrElse openIdx >= rows.Count Then Exit Do
                Dim openNode As DRAVOLIODropDownMenuNode = rows(openIdx)
                If openNode Is Nothing OrElse openNode.Kind <> DRAVOLIODropDownMenuNodeKind.SubMenu Then Exit Do

                previousPanelRect = panelRect
                previousPanelRows = rows
                currentModelNode = openNode
                level += 1
            Loop While level <= 12

            ' Passes the number of panels actually laid out in this pass.
            m.TrimLayoutLevels(m.PanelRects.Count)
        End Sub

        '------------------- Panel clamping helpers -----------------
        Private Shared Function ClampPanelToViewport(panel As SKRect, viewport As SKRect, anchor As SKRect,
                                                     level As Integer, prevPanel As SKRect,
                                                     panelW As Single, panelH As Single, dpi As Single) As SKRect
            ' A viewport of one pixel or less is treated as unknown, and the panel is returned
            ' unclamped.
            If viewport.IsEmpty OrElse viewport.Width <= 1.0F OrElse viewport.Height <= 1.0F Then Return panel
            ' For example, 6 px at dpi 1, and the 4 px floor at dpi 0.5.
            Dim margin As Single = ResolveViewportMarginPx(dpi)
            Dim vL As Single = viewport.Left + margin
            Dim vR As Single = viewport.Right - margin
            Dim vT As Single = viewport.Top + margin
            Dim vB As Single = viewport.Bottom - margin
            ' When the margins consume the whole viewport, the band is widened to fit the panel so
            ' the clamps below never see right < left.
            If vR <= vL Then vR = vL + Math.Max(1.0F, panelW)
            If vB <= vT Then vB = vT + Math.Max(1.0F, panelH)

            Dim left As Single = panel.Left
            Dim top As Single = panel.Top

            If level = 0 Then
                ' A root panel overflowing right is right-aligned with the anchor's right edge.
                ' One overflowing the bottom flips above the anchor with the same 4*dpi gap used
                ' below it.
                If left + panelW > vR Then left = Math.Max(vL, anchor.Right - panelW)
                If top + panelH > vB Then top = Math.Max(vT, anchor.Top - panelH - 4.0F * dpi)
            Else
                ' A submenu overflowing right flips to the parent's left side, 3*dpi (at least 1
                ' px) away. Submenus are never flipped vertically, only clamped below.
                If left + panelW > vR AndAlso Not prevPanel.IsEmpty Then
                    left = prevPanel.Left - panelW - Math.Max(1.0F, 3.0F * dpi)
                End If
            End If

            ' Left is applied before right, and the right clamp is floored at vL, so a panel wider
            ' than the band keeps its left edge and overflows right. In the same way, top wins
            ' over bottom.
            If left < vL Then left = vL
            If left + panelW > vR Then left = Math.Max(vL, vR - panelW)
            If top < vT Then top = vT
            If top + panelH > vB Then top = Math.Max(vT, vB - panelH)

            Return New SKRect(left, top, left + panelW, top + panelH)
        End Function

        Private Shared Function ResolveVisibleContentHeightPx(viewport As SKRect, contentHeightPx As Single, dpi As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            Dim minRowH As Single = 28.0F * dpi
            Dim padY As Single = 6.0F * dpi
            Dim margin As Single = ResolveViewportMarginPx(dpi)
            ' For positive dpi this equals two rows (56 px at dpi 1). A panel is never shrunk
            ' below that to fit a short viewport.
            Dim minVisible As Single = Math.Max(minRowH, minRowH * 2.0F)
            Dim maxVisible As Single = contentHeightPx
            If Not viewport.IsEmpty AndAlso viewport.Height > 1.0F Then
                ' For example, a 400 px viewport at dpi 1 leaves 400 - 12 - 12 = 376 px for rows.
                maxVisible = Math.Max(minVisible, viewport.Height - margin * 2.0F - padY * 2.0F)
            End If
            ' The result lies between one row and the full content height, and with no usable
            ' viewport the whole content is shown. 560 px of content in the 376 px case gives a
            ' 376 px band and 184 px of scroll.
            Return PixelSnap.SnapHalf(Math.Max(minRowH, Math.Min(contentHeightPx, maxVisible)))
        End Function

        Private Shared Function ResolveViewportMarginPx(dpi As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            Return Math.Max(4.0F, 6.0F * dpi)
        End Function

        '------------------- Measurement ----------------------------
        Private Shared Function MeasurePanelContentHeightPx(rows As List(Of DRAVOLIODropDownMenuNode), dpi As Single) As Single
            Dim rowH As Single = 28.0F * dpi
            Dim sepH As Single = 1.0F * dpi
            ' An empty list still measures one row high, so the panel never collapses to padding
            ' alone.
            If rows Is Nothing OrElse rows.Count = 0 Then Return rowH
            Dim total As Single = 0.0F
            For Each n As DRAVOLIODropDownMenuNode In rows
                If n Is Nothing Then Continue For
                total += If(n.Kind = DRAVOLIODropDownMenuNodeKind.Separator, sepH, rowH)
            Next
            Return PixelSnap.SnapHalf(Math.Max(rowH, total))
        End Function

        Private Shared Function MeasurePanelWidthPx(rows As List(Of DRAVOLIODropDownMenuNode), dpi As Single, padX As Single) As Single
            Dim minW As Single = 180.0F * dpi
            Dim maxW As Single = 260.0F * dpi
            Dim lblTs As Single = Math.Max(10.5F, 12.0F * dpi)
            Dim chv As Single = 22.0F * dpi
            Dim iconGap As Single = Math.Max(0.0F, 8.0F * dpi)
            Dim chvPadR As Single = Math.Max(10.0F, 12.0F * dpi)
            Dim shortcutGap As Single = Math.Max(18.0F, 22.0F * dpi)
            Dim longestLabel As Single = 0.0F
            Dim longestShortcut As Single = 0.0F
            Using mp As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill, .TextEncoding = SKTextEncoding.Utf16, .TextSize = lblTs}
                If rows IsNot Nothing Then
                    For Each n As DRAVOLIODropDownMenuNode In rows
                        ' Separators add nothing to the width.
                        If n Is Nothing OrElse n.Kind = DRAVOLIODropDownMenuNodeKind.Separator Then Continue For
                        Dim t As String = If(n.Text, String.Empty)
                        If t.Length > 0 Then
                            Dim lw As Single = TextRendering.DRAVOLIOShapedText.MeasureWidth(t, mp)
                            If lw > longestLabel Then longestLabel = lw
                        End If
                        Dim shortcutText As String = If(n.ShortcutText, String.Empty)
                        If shortcutText.Length > 0 Then
                            Dim sw As Single = TextRendering.DRAVOLIOShapedText.MeasureWidth(shortcutText, mp)
                            If sw > longestShortcut Then longestShortcut = sw
                        End If
                    Next
                End If
            End Using
            ' The shortcut gap is added only when at least one row has a shortcut.
            Dim shortcutWidth As Single = If(longestShortcut > 0.0F, shortcutGap + longestShortcut, 0.0F)
            ' At dpi 1 this is label + 60 px plus the shortcut width. A 100 px label gives 160,
            ' which is raised to the 180 px minimum, and anything above 260 px is capped.
            Dim preferred As Single = padX * 2.0F + iconGap + longestLabel + shortcutWidth + chv + chvPadR
            If preferred < minW Then preferred = minW
            If preferred > maxW Then preferred = maxW
            Return PixelSnap.SnapHalf(preferred)
        End Function

        '------------------------------------------------------------------------------
        ' HITTESTLEVEL
        '   Return the deepest visible level whose panel rect contains ptPx.
        '   Returns -1 when no panel is hit.
        '------------------------------------------------------------------------------
        ''' <summary>
        ''' Hit-tests the visible panel rects. Returns the highest-z (deepest)
        ''' level whose rect contains <paramref name="ptPx"/>; -1 if none.
        ''' </summary>
        Friend Function HitTestLevel(m As DropDownMenuState, ptPx As SKPoint) As Integer
            If m Is Nothing OrElse Not m.IsOpen OrElse m.PanelRects Is Nothing OrElse m.PanelRects.Count = 0 Then Return -1
            ' Scanning starts at the deepest level, so where a clamped child overlaps its parent
            ' the child wins.
            For li As Integer = m.PanelRects.Count - 1 To 0 Step -1
                Dim r As SKRect = m.PanelRects(li)
                If Not r.IsEmpty AndAlso r.Contains(ptPx.X, ptPx.Y) Then Return li
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Hit-tests panels and sub-menu bridges. Returns level index, or -2 when inside
        ''' a sub-menu safe bridge between parent and child panels.
        ''' </summary>
        Friend Function HitTestLevelOrBridge(m As DropDownMenuState, ptPx As SKPoint, dpi As Single) As Integer
            Dim hitLevel As Integer = HitTestLevel(m, ptPx)
            ' Panels take precedence over bridges, and -2 is kept distinct from the -1 miss.
            If hitLevel >= 0 Then Return hitLevel
            If IsPointInsideAnySubMenuBridge(m, ptPx, dpi) Then Return -2
            Return -1
        End Function

        '------------------------------------------------------------------------------
        ' HITTESTROWATLEVEL
        '   Map a pointer position concluded to be inside panel `level` to a
        '   row index (or -1 when the pointer is in padding / outside the
        '   list area). Honours per-level scroll offset.
        '------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the row index under <paramref name="ptPx"/> inside the panel
        ''' at the given level, honouring per-level scroll. Returns -1 when
        ''' outside the panel or when the pointer is over padding/scroll edge.
        ''' </summary>
        Friend Function HitTestRowAtLevel(m As DropDownMenuState, level As Integer, ptPx As SKPoint, dpi As Single) As Integer
            If m Is Nothing OrElse Not m.IsOpen Then Return -1
            dpi = PixelSnap.SafeDpi(dpi)
            If m.PanelRects Is Nothing OrElse level < 0 OrElse level >= m.PanelRects.Count Then Return -1
            Dim panelRect As SKRect = m.PanelRects(level)
            If panelRect.IsEmpty OrElse Not panelRect.Contains(ptPx.X, ptPx.Y) Then Return -1
            Dim rows As List(Of DRAVOLIODropDownMenuNode) = Nothing
            If m.LevelRows IsNot Nothing AndAlso level < m.LevelRows.Count Then rows = m.LevelRows(level)
            If rows Is Nothing OrElse rows.Count = 0 Then Return -1
            Dim padY As Single = 6.0F * dpi
            Dim rowTopBase As Single = panelRect.Top + padY
            Dim rowBottomBase As Single = panelRect.Bottom - padY
            ' The top and bottom padding strips map to no row.
            If ptPx.Y < rowTopBase OrElse ptPx.Y > rowBottomBase Then Return -1
            ' Converts to content coordinates: a pointer 50 px below the band top with 30 px of
            ' scroll is content y 80, which is row 2 with 28 px rows.
            Dim contentY As Single = ptPx.Y - rowTopBase + m.GetScrollOffsetPx(level)
            If contentY < 0.0F Then Return -1
            Dim accumulated As Single = 0.0F
            For i As Integer = 0 To rows.Count - 1
                Dim h As Single = GetRowHeightPx(rows(i), dpi)
                ' Intervals are half-open, so a y exactly on a boundary belongs to the lower row.
                If contentY >= accumulated AndAlso contentY < accumulated + h Then Return i
                accumulated += h
            Next
            ' Reached below the last row, for example when a panel held at its minimum height sits
            ' over shorter content.
            Return -1
        End Function

        '------------------------------------------------------------------------------
        ' SCROLLLEVEL
        '   Apply a wheel/keyboard delta (in PIXELS) to a level's offset and
        '   clamp into [0, max]. Returns True when scroll actually changed.
        '------------------------------------------------------------------------------
        ''' <summary>
        ''' Adds <paramref name="deltaPx"/> to the level's scroll offset and clamps
        ''' into [0, max]. Returns True if the displayed offset actually changed.
        ''' </summary>
        Friend Function ScrollLevel(m As DropDownMenuState, level As Integer, deltaPx As Single, dpi As Single) As Boolean
            If m Is Nothing Then Return False
            ' Requires a prior UpdateLayout, because the level must already have a panel rect.
            If level < 0 OrElse level >= m.PanelRects.Count Then Return False
            Dim prev As Single = m.GetScrollOffsetPx(level)
            Dim target As Single = prev + deltaPx
            ' The unclamped sum is stored first and then clamped against the content height
            ' recorded by the last layout, so over-scrolling stops at either end.
            m.SetScrollOffsetPx(level, target)
            ClampScrollForLevel(m, level, m.PanelRects(level), dpi)
            ' A 0.01 px tolerance keeps float noise from the clamp from being reported as a
            ' change.
            Return Math.Abs(m.GetScrollOffsetPx(level) - prev) > 0.01F
        End Function

        '------------------------------------------------------------------------------
        ' ENSUREROWVISIBLE
        '   Keyboard auto-scroll helper: when navigating Up/Down through
        '   focusable rows, ensure the focused row is fully within the
        '   visible band of its panel.
        '------------------------------------------------------------------------------
        ''' <summary>
        ''' Adjusts the scroll offset of <paramref name="level"/> so that the row at
        ''' <paramref name="rowIndex"/> is fully visible within the panel. Returns
        ''' True if the scroll actually changed.
        ''' </summary>
        Friend Function EnsureRowVisible(m As DropDownMenuState, level As Integer, rowIndex As Integer, dpi As Single) As Boolean
            If m Is Nothing Then Return False
            If level < 0 OrElse level >= m.PanelRects.Count Then Return False
            If level >= m.LevelRows.Count Then Return False
            Dim rows As List(Of DRAVOLIODropDownMenuNode) = m.LevelRows(level)
            If rows Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= rows.Count Then Return False
            dpi = PixelSnap.SafeDpi(dpi)
            Dim panelR As SKRect = m.PanelRects(level)
            If panelR.IsEmpty Then Return False
            Dim padY As Single = 6.0F * dpi
            ' The band is the panel height minus top and bottom padding, the same measure
            ' ClampScrollForLevel uses.
            Dim bandHeight As Single = Math.Max(0.0F, panelR.Height - padY * 2.0F)
            If bandHeight <= 1.0F Then Return False
            Dim rowTop As Single = GetRowTopOffsetPx(rows, rowIndex, dpi)
            Dim rowBottom As Single = rowTop + GetRowHeightPx(rows(rowIndex), dpi)
            Dim cur As Single = m.GetScrollOffsetPx(level)
            Dim target As Single = cur
            ' Scrolls only as far as needed: a row above the band is aligned to the band's top,
            ' and one below it to the band's bottom. At dpi 1 with a 376 px band, row 15 (no
            ' separators) spans 420 to 448, so from offset 0 the target becomes 72.
            If rowTop < target Then
                target = rowTop
            ElseIf rowBottom > target + bandHeight Then
                target = rowBottom - bandHeight
            End If
            m.SetScrollOffsetPx(level, target)
            ClampScrollForLevel(m, level, panelR, dpi)
            Return Math.Abs(m.GetScrollOffsetPx(level) - cur) > 0.01F
        End Function

        Friend Function IsPointInsideAnySubMenuBridge(m As DropDownMenuState, ptPx As SKPoint, dpi As Single) As Boolean
            If m Is Nothing OrElse Not m.IsOpen Then Return False
            If m.PanelRects Is Nothing OrElse m.LevelRows Is Nothing Then Return False
            If m.PanelRects.Count <= 1 Then Return False

            dpi = PixelSnap.SafeDpi(dpi)
            ' Starts at 1 because each bridge joins level - 1 to level.
            For level As Integer = 1 To m.PanelRects.Count - 1
                Dim bridge As SKRect = BuildSubMenuBridgeRect(m, level, dpi)
                If Not bridge.IsEmpty AndAlso bridge.Contains(ptPx.X, ptPx.Y) Then Return True
            Next
            Return False
        End Function

        Friend Function BuildSubMenuBridgeRect(m As DropDownMenuState, level As Integer, dpi As Single) As SKRect
            If m Is Nothing OrElse level <= 0 OrElse m.PanelRects Is Nothing OrElse m.LevelRows Is Nothing Then Return SKRect.Empty
            If level >= m.PanelRects.Count OrElse level - 1 >= m.LevelRows.Count Then Return SKRect.Empty

            dpi = PixelSnap.SafeDpi(dpi)
            Dim parentPanel As SKRect = m.PanelRects(level - 1)
            Dim childPanel As SKRect = m.PanelRects(level)
            If parentPanel.IsEmpty OrElse childPanel.IsEmpty Then Return SKRect.Empty

            Dim parentRows As List(Of DRAVOLIODropDownMenuNode) = m.LevelRows(level - 1)
            If parentRows Is Nothing OrElse parentRows.Count = 0 Then Return SKRect.Empty
            Dim openIndex As Integer = GetOpenIndex(m, level - 1)
            If openIndex < 0 OrElse openIndex >= parentRows.Count Then Return SKRect.Empty
            Dim parentNode As DRAVOLIODropDownMenuNode = parentRows(openIndex)
            If parentNode Is Nothing OrElse parentNode.Kind <> DRAVOLIODropDownMenuNodeKind.SubMenu Then Return SKRect.Empty

            Dim padY As Single = 6.0F * dpi
            Dim bridgeHorizontalInset As Single = Math.Max(6.0F, 8.0F * dpi)
            Dim bridgeVerticalInset As Single = Math.Max(8.0F, 10.0F * dpi)
            ' Screen y of the parent's open row, using the same offset math as the child alignment
            ' in UpdateLayout.
            Dim rowTop As Single = parentPanel.Top + padY + GetRowTopOffsetPx(parentRows, openIndex, dpi) - m.GetScrollOffsetPx(level - 1)
            Dim rowBottom As Single = rowTop + GetRowHeightPx(parentNode, dpi)

            ' With the child one pixel right of the parent at dpi 1, this is a strip straddling
            ' the seam from parent.Right - 8 to parent.Right + 9.
            Dim bridgeLeft As Single = Math.Min(parentPanel.Right - bridgeHorizontalInset, childPanel.Left - bridgeHorizontalInset)
            Dim bridgeRight As Single = Math.Max(parentPanel.Right + bridgeHorizontalInset, childPanel.Left + bridgeHorizontalInset)
            ' Vertically it covers both the open row and the whole child panel, plus 10 px (at dpi
            ' 1) above and below.
            Dim bridgeTop As Single = Math.Min(rowTop, childPanel.Top) - bridgeVerticalInset
            Dim bridgeBottom As Single = Math.Max(rowBottom, childPanel.Bottom) + bridgeVerticalInset

            If bridgeRight <= bridgeLeft OrElse bridgeBottom <= bridgeTop Then Return SKRect.Empty
            Return PixelSnap.SnapRectHalf(New SKRect(bridgeLeft, bridgeTop, bridgeRight, bridgeBottom))
        End Function

        '------------------------------------------------------------------------------
        ' CLAMPSCROLLFORLEVEL
        '   Clamp the per-level scroll offset into [0, contentHeight - areaHeight].
        '   contentHeight is the full natural height of THIS level's rows;
        '   areaHeight is the visible inner band (panel height minus padding).
        '------------------------------------------------------------------------------
        Private Shared Sub ClampScrollForLevel(m As DropDownMenuState, level As Integer, panel As SKRect, dpi As Single)
            If m Is Nothing OrElse level < 0 Then Exit Sub
            ' Makes sure the level's slot exists before it is read and written.
            m.EnsureScrollLevel(level)
            Dim contentH As Single = 0.0F
            ' With no recorded content height, the maximum is 0 and the offset is forced to 0.
            If level < m.LevelContentHeightsPx.Count Then contentH = m.LevelContentHeightsPx(level)
            Dim padY As Single = 6.0F * PixelSnap.SafeDpi(dpi)
            Dim areaH As Single = Math.Max(0.0F, panel.Height - padY * 2.0F)
            ' For example, 560 px of content in a 376 px band allows offsets from 0 to 184.
            Dim maxScroll As Single = Math.Max(0.0F, contentH - areaH)
            Dim cur As Single = m.GetScrollOffsetPx(level)
            If cur > maxScroll Then cur = maxScroll
            If cur < 0.0F Then cur = 0.0F
            m.SetScrollOffsetPx(level, cur)
        End Sub

        '------------------------------------------------------------------------------
        ' GETROWTOPOFFSETPX
        '   Sum of row heights for rows [0..idx-1] in `rows`, used to compute
        '   the vertical offset of row `idx` from the top of the panel content
        '   band (after padY). Shared so the responder can reuse for hover
        '   invalidation rect computation if needed.
        '------------------------------------------------------------------------------
        Friend Shared Function GetRowTopOffsetPx(rows As List(Of DRAVOLIODropDownMenuNode), idx As Integer, dpi As Single) As Single
            ' An idx of 0 or less is the first row, at offset 0.
            If rows Is Nothing OrElse rows.Count = 0 OrElse idx <= 0 Then Return 0.0F
            Dim total As Single = 0.0F
            ' An idx past the end yields the full content height. Rows [item, separator, item] at
            ' dpi 1 give an offset of 29 for idx 2.
            Dim last As Integer = Math.Min(idx, rows.Count) - 1
            For i As Integer = 0 To last
                total += GetRowHeightPx(rows(i), dpi)
            Next
            Return total
        End Function

        '------------------------------------------------------------------------------
        ' GETROWHEIGHTPX
        '   Pure height query: 1*dpi for separators, 28*dpi for all others.
        '   No painter dependency - safe to call from anywhere.
        '------------------------------------------------------------------------------
        Friend Shared Function GetRowHeightPx(node As DRAVOLIODropDownMenuNode, dpi As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            ' A null node counts as a full 28*dpi row here. Row hit-testing, scroll-into-view and
            ' submenu alignment all sum these heights.
            If node IsNot Nothing AndAlso node.Kind = DRAVOLIODropDownMenuNodeKind.Separator Then Return 1.0F * dpi
            Return 28.0F * dpi
        End Function

        '------------------------------------------------------------------------------
        ' GETOPENINDEX
        '   Resolve the open-row index of `level` in the open path, or -1.
        '------------------------------------------------------------------------------
        Friend Function GetOpenIndex(m As DropDownMenuState, level As Integer) As Integer
            If m Is Nothing OrElse m.OpenPath Is Nothing Then Return -1
            ' A level beyond the open path has no open row.
            If level < 0 OrElse level >= m.OpenPath.Count Then Return -1
            Return m.OpenPath(level)
        End Function

    End Class

End Namespace
