' Paints the transfer list's two panels with their titles, counts, search boxes and rows, the
' four-button action rail, and two motion effects: a selection pill that slides between rows and a
' pulse on a row that just received an item. Painting also records geometry that input handling
' reads later, the search box and action button rectangles, so hit testing follows the last
' painted frame. Row positions are rebuilt the same way here, in row hit testing and in the
' overlay resolver, and the three must stay in step. Motion runners write progress fields through
' callbacks, and each draw pass reads those fields.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports SkiaSharp
Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports DRAVOLIOMotionTransitionPlan = Privarex.UI.Motion.DRAVOLIOMotionTransitionPlan
Imports DRAVOLIOMotionTokenId = Privarex.UI.Motion.DRAVOLIOMotionTokenId
Imports DRAVOLIOMotionTimelineRunner = Privarex.UI.Motion.DRAVOLIOMotionTimelineRunner

Namespace Components
    Partial Public NotInheritable Class DRAVOLIOTransferList
        Inherits DRAVOLIOControlBase

#Region "Rendering"
        ''' <summary>
        ''' Draws a panel with its title, item count, search box and rows.
        ''' </summary>
        Private Sub DrawPanel(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal rect As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan, ByVal availablePanel As Boolean)
            ' A degenerate panel or a missing plan draws nothing.
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F OrElse plan Is Nothing Then Return
            Dim accent As SKColor = DRAVOLIOTransferListPolicy.ResolveAccentColor(ctx)
            Dim primary As SKColor = DRAVOLIOTransferListPolicy.ResolvePrimaryTextColor(ctx)
            Dim muted As SKColor = DRAVOLIOTransferListPolicy.ResolveMutedTextColor(ctx)
            Dim radius As Single = plan.PanelRadiusPx

            ' The panel background is the accent at low alpha; the border is inset half a device
            ' pixel so a one-pixel stroke stays inside the rect, and its radius shrinks by the
            ' same half pixel but not below 2 times dpi.
            Using surfaceFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(30)}
                canvas.DrawRoundRect(rect, radius, radius, surfaceFill)
            End Using

            Using border As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = muted.WithAlpha(62)}
                canvas.DrawRoundRect(Inset(rect, 0.5F * dpi), Math.Max(2.0F * dpi, radius - 0.5F * dpi), Math.Max(2.0F * dpi, radius - 0.5F * dpi), border)
            End Using

            Dim padding As Single = plan.PanelPaddingPx
            ' The title band is 30 times dpi times the chrome scale tall; row hit testing and the
            ' overlay resolver repeat this figure.
            Dim titleRect As New SKRect(rect.Left + padding, rect.Top + padding, rect.Right - padding, rect.Top + padding + 30.0F * dpi * plan.ResponsiveProfile.ChromeScale)
            Dim panelTitle As String = If(availablePanel, _availableTitle, _selectedTitle)
            Dim filteredCount As Integer = BuildVisibleIndexes(If(availablePanel, _available, _selected), If(availablePanel, _availableFilterText, _selectedFilterText)).Count
            Dim totalCount As Integer = If(availablePanel, _available.Count, _selected.Count)
            ' The count reads filtered over total, for example 3 / 10 when three of ten items
            ' match the filter, formatted for the current culture.
            Dim countText As String = filteredCount.ToString(CultureInfo.CurrentCulture) & " / " & totalCount.ToString(CultureInfo.CurrentCulture)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, panelTitle, titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, primary, TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            If plan.ShowPanelCounts Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, countText, titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, muted.WithAlpha(150), TypographyTextPrimitives.TextAlign.Right, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            End If

            Dim rowsTop As Single = titleRect.Bottom + plan.RowGapPx
            If plan.ShowSearch AndAlso plan.SearchHeightPx > 1.0F Then
                ' The snapped search rect is stored per panel each frame and set to Empty when the
                ' search box is hidden, so no stale rect remains.
                Dim searchRect As SKRect = PixelSnap.SnapRect(New SKRect(rect.Left + padding, rowsTop, rect.Right - padding, rowsTop + plan.SearchHeightPx), dpi)
                If availablePanel Then
                    _availableSearchRect = searchRect
                Else
                    _selectedSearchRect = searchRect
                End If

                DrawSearchBox(canvas, ctx, searchRect, dpi, plan, accent, muted, If(availablePanel, _availableFilterText, _selectedFilterText), availablePanel)
                rowsTop = searchRect.Bottom + plan.RowGapPx
            Else
                If availablePanel Then
                    _availableSearchRect = SKRect.Empty
                Else
                    _selectedSearchRect = SKRect.Empty
                End If
            End If

            ' Rows fill the rest of the panel down to the bottom padding.
            Dim rowRect As New SKRect(rect.Left + padding, rowsTop, rect.Right - padding, rect.Bottom - padding)
            DrawRows(canvas, ctx, rowRect, dpi, plan, availablePanel, primary, muted, accent)
        End Sub

        ''' <summary>
        ''' Draws the filter search control.
        ''' </summary>
        Private Sub DrawSearchBox(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal rect As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan, ByVal accent As SKColor, ByVal muted As SKColor, ByVal filterText As String, ByVal availablePanel As Boolean)
            ' The search box of the panel that receives typing is drawn a little stronger, alpha
            ' 34 against 22.
            Dim active As Boolean = _activeAvailablePanel = availablePanel
            Using border As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(If(active, CByte(34), CByte(22)))}
                canvas.DrawRoundRect(rect, rect.Height * 0.5F, rect.Height * 0.5F, border)
            End Using

            ' An empty filter shows the placeholder Search in the muted colour.
            Dim text As String = If(String.IsNullOrEmpty(filterText), "Search", filterText)
            Dim color As SKColor = If(String.IsNullOrEmpty(filterText), muted.WithAlpha(132), DRAVOLIOTransferListPolicy.ResolvePrimaryTextColor(ctx))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, InsetHorizontal(rect, 10.0F * dpi * plan.ResponsiveProfile.GapScale), dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, color, TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Draws visible item rows.
        ''' </summary>
        Private Sub DrawRows(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal rowsRect As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan, ByVal availablePanel As Boolean, ByVal primary As SKColor, ByVal muted As SKColor, ByVal accent As SKColor)
            Dim source As List(Of String) = If(availablePanel, _available, _selected)
            Dim selectedIndex As Integer = If(availablePanel, _availableSelectedIndex, _selectedSelectedIndex)
            Dim topIndex As Integer = If(availablePanel, _availableTopIndex, _selectedTopIndex)
            Dim filter As String = If(availablePanel, _availableFilterText, _selectedFilterText)
            Dim emptyText As String = If(availablePanel, "No available items", "No selected items")
            ' Visible rows are the filtered indexes into the full source list.
            Dim visibleIndexes As List(Of Integer) = BuildVisibleIndexes(source, filter)
            If visibleIndexes.Count <= 0 Then
                ' Tells an empty list apart from a filter that matches nothing.
                Dim noMatches As String = If(source.Count = 0, emptyText, "No matches")
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, noMatches, rowsRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, muted.WithAlpha(132), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
                Return
            End If

            Dim rowHeight As Single = plan.RowHeightPx
            Dim rowGap As Single = plan.RowGapPx
            ' The scroll offset is clamped into the filtered list the same way hit testing does
            ' it.
            Dim safeTop As Integer = Math.Max(0, Math.Min(topIndex, Math.Max(0, visibleIndexes.Count - 1)))
            ' One gap is added to the height because the last row has no trailing gap. Example:
            ' rows area 120 tall, row 28, gap 4 give floor(124 / 32) = 3 rows; at least one row is
            ' always attempted.
            Dim capacityRows As Integer = Math.Max(1, CInt(Math.Floor((rowsRect.Height + rowGap) / Math.Max(1.0F, rowHeight + rowGap))))
            ' Rows drawn are the fewest of the plan's maximum, what fits, and the filtered rows
            ' left after the offset.
            Dim maxRows As Integer = Math.Min(Math.Min(plan.MaxVisibleRows, capacityRows), visibleIndexes.Count - safeTop)
            For i As Integer = 0 To maxRows - 1
                Dim itemIndex As Integer = visibleIndexes(safeTop + i)
                Dim top As Single = rowsRect.Top + i * (rowHeight + rowGap)
                ' A half-device-pixel tolerance lets a row that ends just past the bottom after
                ' snapping still draw; any row further out ends the loop.
                If top + rowHeight > rowsRect.Bottom + 0.5F * dpi Then Exit For
                Dim rect As SKRect = PixelSnap.SnapRect(New SKRect(rowsRect.Left, top, rowsRect.Right, top + rowHeight), dpi)
                ' itemIndex is a full-list index, the same kind as the stored selection index it
                ' is compared with.
                DrawRow(canvas, ctx, rect, dpi, plan, availablePanel, itemIndex, source(itemIndex), itemIndex = selectedIndex, primary, muted, accent)
            Next

            ' Overlays are drawn after the rows so they sit on top of the row fills.
            DrawTransferListMotionOverlays(canvas, dpi, plan, availablePanel, accent)
        End Sub

        ''' <summary>
        ''' Draws one item row.
        ''' </summary>
        Private Sub DrawRow(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal rowRect As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan, ByVal availablePanel As Boolean, ByVal index As Integer, ByVal text As String, ByVal selected As Boolean, ByVal primary As SKColor, ByVal muted As SKColor, ByVal accent As SKColor)
            ' Hover and press match on both panel flag and index, since the same index exists in
            ' both panels.
            Dim hover As Boolean = _hoverRow.Index = index AndAlso _hoverRow.LeftList = availablePanel
            Dim pressed As Boolean = _pressedRow.Index = index AndAlso _pressedRow.LeftList = availablePanel
            ' Corner radius is 34 percent of the row height, but never under 6 times dpi.
            Dim radius As Single = Math.Max(6.0F * dpi, rowRect.Height * 0.34F)
            ' While the selection pill slides toward this row, the row's own fill is withheld so
            ' the two do not stack.
            Dim showSelectedFill As Boolean = selected AndAlso Not ShouldSuppressTransferListSelectionFill(availablePanel, index)
            If showSelectedFill OrElse hover OrElse pressed Then
                ' Press wins over selection and selection over hover: alpha 54 pressed, 74
                ' selected, 34 hovered.
                Dim alpha As Byte = If(pressed, CByte(54), If(showSelectedFill, CByte(74), CByte(34)))
                Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(alpha)}
                    canvas.DrawRoundRect(rowRect, radius, radius, fill)
                End Using
            End If

            Dim textRect As SKRect = Inset(rowRect, 10.0F * dpi * plan.ResponsiveProfile.GapScale)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, primary, TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Draws the transfer action rail in the orientation of the layout.
        ''' </summary>
        Private Sub DrawRail(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal body As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan)
            If plan Is Nothing OrElse _railRect.Width <= 1.0F OrElse _railRect.Height <= 1.0F Then Return
            ' Stacked panels get a horizontal row of buttons between them; side-by-side panels get
            ' a vertical column.
            If plan.IsStacked Then DrawHorizontalRail(canvas, ctx, dpi, plan) Else DrawVerticalRail(canvas, ctx, dpi, plan)
        End Sub

        ''' <summary>
        ''' Draws vertical actions centered on the rail.
        ''' </summary>
        Private Sub DrawVerticalRail(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan)
            ' The four button rects written here are the ones HitTestAction tests, so before the
            ' first render they are empty and no action can be hit.
            Dim centerY As Single = _railRect.MidY
            Dim buttonHeight As Single = plan.ButtonHeightPx
            Dim buttonGap As Single = plan.ButtonGapPx
            ' Buttons are at least 28 times dpi wide even when the rail is narrower.
            Dim buttonWidth As Single = Math.Max(28.0F * dpi, _railRect.Width)
            Dim buttonLeft As Single = _railRect.MidX - buttonWidth * 0.5F
            ' Four buttons and three gaps are centred on the rail. Example: height 32 and gap 8
            ' give 152, so the first button starts 76 above the rail's middle.
            Dim totalHeight As Single = buttonHeight * 4.0F + buttonGap * 3.0F
            Dim top As Single = centerY - totalHeight * 0.5F
            _addOneRect = PixelSnap.SnapRect(New SKRect(buttonLeft, top, buttonLeft + buttonWidth, top + buttonHeight), dpi)
            _addAllRect = PixelSnap.SnapRect(New SKRect(buttonLeft, _addOneRect.Bottom + buttonGap, buttonLeft + buttonWidth, _addOneRect.Bottom + buttonGap + buttonHeight), dpi)
            _removeOneRect = PixelSnap.SnapRect(New SKRect(buttonLeft, _addAllRect.Bottom + buttonGap, buttonLeft + buttonWidth, _addAllRect.Bottom + buttonGap + buttonHeight), dpi)
            _removeAllRect = PixelSnap.SnapRect(New SKRect(buttonLeft, _removeOneRect.Bottom + buttonGap, buttonLeft + buttonWidth, _removeOneRect.Bottom + buttonGap + buttonHeight), dpi)
            ' In right-to-left layout the available panel sits on the right, so the chevrons flip
            ' to keep pointing from the source panel toward the destination.
            Dim rtl As Boolean = DRAVOLIOTransferListPolicy.ResolveRightToLeft()
            DrawTransferButton(canvas, ctx, _addOneRect, dpi, plan, TransferAction.AddOne, If(rtl, "‹", "›"), CanAddOne())
            DrawTransferButton(canvas, ctx, _addAllRect, dpi, plan, TransferAction.AddAll, If(rtl, "‹‹", "››"), _available.Count > 0)
            DrawTransferButton(canvas, ctx, _removeOneRect, dpi, plan, TransferAction.RemoveOne, If(rtl, "›", "‹"), CanRemoveOne())
            DrawTransferButton(canvas, ctx, _removeAllRect, dpi, plan, TransferAction.RemoveAll, If(rtl, "››", "‹‹"), _selected.Count > 0)
        End Sub

        ''' <summary>
        ''' Draws horizontal actions when the panels are stacked.
        ''' </summary>
        Private Sub DrawHorizontalRail(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan)
            ' Button height is the plan value, limited by the rail height but allowed down to 20
            ' times dpi.
            Dim buttonHeight As Single = Math.Min(plan.ButtonHeightPx, Math.Max(20.0F * dpi, _railRect.Height))
            Dim buttonGap As Single = plan.ButtonGapPx
            ' Each button gets a quarter of the rail width left after three gaps, at least 30
            ' times dpi, capped at 54 times dpi times chrome scale. Example: rail 400 wide, gap 8,
            ' dpi 1, scale 1 give (400 - 24) / 4 = 94, capped to 54, so the group is 54 × 4 + 24 =
            ' 240 wide and centred.
            Dim maxButtonWidth As Single = Math.Min(54.0F * dpi * plan.ResponsiveProfile.ChromeScale, Math.Max(30.0F * dpi, (_railRect.Width - buttonGap * 3.0F) / 4.0F))
            Dim groupWidth As Single = maxButtonWidth * 4.0F + buttonGap * 3.0F
            Dim left As Single = _railRect.MidX - groupWidth * 0.5F
            Dim top As Single = _railRect.MidY - buttonHeight * 0.5F
            _addOneRect = PixelSnap.SnapRect(New SKRect(left, top, left + maxButtonWidth, top + buttonHeight), dpi)
            _addAllRect = PixelSnap.SnapRect(New SKRect(_addOneRect.Right + buttonGap, top, _addOneRect.Right + buttonGap + maxButtonWidth, top + buttonHeight), dpi)
            _removeOneRect = PixelSnap.SnapRect(New SKRect(_addAllRect.Right + buttonGap, top, _addAllRect.Right + buttonGap + maxButtonWidth, top + buttonHeight), dpi)
            _removeAllRect = PixelSnap.SnapRect(New SKRect(_removeOneRect.Right + buttonGap, top, _removeOneRect.Right + buttonGap + maxButtonWidth, top + buttonHeight), dpi)
            ' Stacked layout always puts the available panel on top, so down arrows add and up
            ' arrows remove in either text direction.
            DrawTransferButton(canvas, ctx, _addOneRect, dpi, plan, TransferAction.AddOne, "↓", CanAddOne())
            DrawTransferButton(canvas, ctx, _addAllRect, dpi, plan, TransferAction.AddAll, "↓↓", _available.Count > 0)
            DrawTransferButton(canvas, ctx, _removeOneRect, dpi, plan, TransferAction.RemoveOne, "↑", CanRemoveOne())
            DrawTransferButton(canvas, ctx, _removeAllRect, dpi, plan, TransferAction.RemoveAll, "↑↑", _selected.Count > 0)
        End Sub

        ''' <summary>
        ''' Draws one transfer action button.
        ''' </summary>
        Private Sub DrawTransferButton(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal rect As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan, ByVal action As TransferAction, ByVal glyph As String, ByVal enabledAction As Boolean)
            Dim accent As SKColor = DRAVOLIOTransferListPolicy.ResolveAccentColor(ctx)
            Dim primary As SKColor = DRAVOLIOTransferListPolicy.ResolvePrimaryTextColor(ctx)
            Dim muted As SKColor = DRAVOLIOTransferListPolicy.ResolveMutedTextColor(ctx)
            Dim pressed As Boolean = _pressedAction = action
            Dim hovered As Boolean = _hoverAction = action
            ' A disabled button stays at alpha 28 whatever the pointer does; otherwise pressed 84,
            ' hovered 58, at rest 36.
            Dim alpha As Byte = If(Not enabledAction, CByte(28), If(pressed, CByte(84), If(hovered, CByte(58), CByte(36))))
            Using buttonFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(alpha)}
                canvas.DrawRoundRect(rect, plan.ButtonRadiusPx, plan.ButtonRadiusPx, buttonFill)
            End Using

            ' The glyph uses the muted colour when the action cannot run.
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, glyph, rect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, If(enabledAction, primary, muted), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

#End Region

#Region "Runtime State"
        ''' <summary>
        ''' Starts selected-row indicator motion.
        ''' </summary>
        Private Sub StartTransferListSelectionMotion(ByVal availablePanel As Boolean, ByVal previousIndex As Integer, ByVal nextIndex As Integer)
            ' The previous runner is disposed without resetting state, since the fields are
            ' overwritten below.
            StopTransferListSelectionMotion(False)
            ' There is nothing to slide when either end has no selection or both ends match;
            ' progress 1 marks the motion as finished.
            If previousIndex < 0 OrElse nextIndex < 0 OrElse previousIndex = nextIndex Then
                _hasTransferSelectionMotion = False
                _transferSelectionProgress = 1.0F
                Return
            End If

            _transferSelectionPanelAvailable = availablePanel
            _transferSelectionFromIndex = previousIndex
            _transferSelectionToIndex = nextIndex
            _transferSelectionProgress = 0.0F
            _hasTransferSelectionMotion = True

            ' The plan runs from 0 to 1 for the row-selection token; when it says not to animate,
            ' completion runs at once and resets the state.
            Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.RowSelectionMove, 0.0F, 1.0F)
            If Not plan.ShouldAnimate Then
                CompleteTransferListSelectionMotionFrame(Nothing)
                Return
            End If

            ' The runner gets three callbacks: repaint, apply a frame's progress, and complete.
            _transferSelectionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me, "DRAVOLIOTransferList.Selection", plan,
                                                                            AddressOf InvalidateVisual,
                                                                            AddressOf ApplyTransferListSelectionMotionFrame,
                                                                            AddressOf CompleteTransferListSelectionMotionFrame,
                                                                            Nothing)
            _transferSelectionRunner.Start()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Applies selected-row indicator motion frame.
        ''' </summary>
        Private Sub ApplyTransferListSelectionMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            ' The frame value is clamped into the 0 to 1 progress that the overlay reads.
            _transferSelectionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            _hasTransferSelectionMotion = True
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Completes selected-row indicator motion.
        ''' </summary>
        Private Sub CompleteTransferListSelectionMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            ' Completion disposes the runner and resets the fields, so the row's normal selected
            ' fill returns.
            StopTransferListSelectionMotion(True)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Stops selected-row indicator motion.
        ''' </summary>
        Private Sub StopTransferListSelectionMotion(ByVal resetState As Boolean)
            If _transferSelectionRunner IsNot Nothing Then
                _transferSelectionRunner.Dispose()
                _transferSelectionRunner = Nothing
            End If

            ' False is passed when restarting, because the caller sets new values; True on
            ' completion and on disposal.
            If resetState Then
                _transferSelectionPanelAvailable = True
                _transferSelectionFromIndex = -1
                _transferSelectionToIndex = -1
                _transferSelectionProgress = 1.0F
                _hasTransferSelectionMotion = False
            End If
        End Sub

        ''' <summary>
        ''' Returns whether selected-row indicator motion is active.
        ''' </summary>
        Private Function IsTransferListSelectionMotionActive() As Boolean
            ' The flag alone is not enough; the runner must exist and report running.
            Return _hasTransferSelectionMotion AndAlso _transferSelectionRunner IsNot Nothing AndAlso _transferSelectionRunner.IsRunning
        End Function

        ''' <summary>
        ''' Returns whether the regular row selected-fill should be suppressed for the animated target row.
        ''' </summary>
        Private Function ShouldSuppressTransferListSelectionFill(ByVal availablePanel As Boolean, ByVal index As Integer) As Boolean
            ' Only the target row, and only in the animating panel, loses its regular fill.
            Return IsTransferListSelectionMotionActive() AndAlso _transferSelectionPanelAvailable = availablePanel AndAlso index = _transferSelectionToIndex
        End Function

        ''' <summary>
        ''' Starts transfer-target pulse motion.
        ''' </summary>
        Private Sub StartTransferListTransferPulse(ByVal availablePanel As Boolean, ByVal targetIndex As Integer)
            StopTransferListTransferPulse(False)
            ' A negative target index clears the pulse instead of starting it.
            If targetIndex < 0 Then
                _hasTransferPulseMotion = False
                _transferPulseProgress = 1.0F
                Return
            End If

            _transferPulsePanelAvailable = availablePanel
            _transferPulseIndex = targetIndex
            _transferPulseProgress = 0.0F
            _hasTransferPulseMotion = True

            ' Same pattern as the selection motion, using the drop-feedback token; without
            ' animation the pulse completes at once.
            Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.DropFeedback, 0.0F, 1.0F)
            If Not plan.ShouldAnimate Then
                CompleteTransferListTransferPulseFrame(Nothing)
                Return
            End If

            _transferPulseRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me, "DRAVOLIOTransferList.TransferPulse", plan,
                                                                        AddressOf InvalidateVisual,
                                                                        AddressOf ApplyTransferListTransferPulseFrame,
                                                                        AddressOf CompleteTransferListTransferPulseFrame,
                                                                        Nothing)
            _transferPulseRunner.Start()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Applies transfer-target pulse motion frame.
        ''' </summary>
        Private Sub ApplyTransferListTransferPulseFrame(ByVal frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            ' Progress read by the pulse overlay, clamped into 0 to 1.
            _transferPulseProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            _hasTransferPulseMotion = True
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Completes transfer-target pulse motion.
        ''' </summary>
        Private Sub CompleteTransferListTransferPulseFrame(ByVal frame As DRAVOLIOMotionFrame)
            StopTransferListTransferPulse(True)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Stops transfer-target pulse motion.
        ''' </summary>
        Private Sub StopTransferListTransferPulse(ByVal resetState As Boolean)
            If _transferPulseRunner IsNot Nothing Then
                _transferPulseRunner.Dispose()
                _transferPulseRunner = Nothing
            End If

            If resetState Then
                ' Reset leaves an idle pulse: no panel, index -1 and full progress.
                _transferPulsePanelAvailable = False
                _transferPulseIndex = -1
                _transferPulseProgress = 1.0F
                _hasTransferPulseMotion = False
            End If
        End Sub

        ''' <summary>
        ''' Returns whether transfer-target pulse motion is active.
        ''' </summary>
        Private Function IsTransferListTransferPulseActive() As Boolean
            ' As with the selection motion, the pulse counts as active only while its runner is
            ' running.
            Return _hasTransferPulseMotion AndAlso _transferPulseRunner IsNot Nothing AndAlso _transferPulseRunner.IsRunning
        End Function

        ''' <summary>
        ''' Draws transient transfer list motion overlays over current item bounds.
        ''' </summary>
        Private Sub DrawTransferListMotionOverlays(ByVal canvas As SKCanvas, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan, ByVal availablePanel As Boolean, ByVal accent As SKColor)
            DrawTransferListSelectionMotionOverlay(canvas, dpi, plan, availablePanel, accent)
            DrawTransferListTransferPulseOverlay(canvas, dpi, plan, availablePanel, accent)
        End Sub

        ''' <summary>
        ''' Draws selection pill motion between old and new visible item bounds.
        ''' </summary>
        Private Sub DrawTransferListSelectionMotionOverlay(ByVal canvas As SKCanvas, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan, ByVal availablePanel As Boolean, ByVal accent As SKColor)
            ' The pill is drawn only in the panel where the selection moved.
            If canvas Is Nothing OrElse plan Is Nothing OrElse Not IsTransferListSelectionMotionActive() OrElse _transferSelectionPanelAvailable <> availablePanel Then Return
            Dim fromRect As SKRect = ResolveTransferListVisibleRowRect(availablePanel, _transferSelectionFromIndex, plan, dpi)
            Dim toRect As SKRect = ResolveTransferListVisibleRowRect(availablePanel, _transferSelectionToIndex, plan, dpi)
            ' If either end row is not currently drawn, filtered out or scrolled away, the
            ' resolver returns Empty and the pill is skipped.
            If fromRect.Width <= 1.0F OrElse fromRect.Height <= 1.0F OrElse toRect.Width <= 1.0F OrElse toRect.Height <= 1.0F Then Return

            ' The pill is interpolated between the two rows by progress and uses alpha 74, the
            ' same as the selected fill it gives way to.
            Dim rect As SKRect = PixelSnap.SnapRect(LerpRect(fromRect, toRect, DRAVOLIOMotionSystem.ClampProgress(_transferSelectionProgress)), dpi)
            Dim radius As Single = Math.Max(6.0F * dpi, rect.Height * 0.34F)
            Using selectionOverlay As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(74), .BlendMode = SKBlendMode.SrcOver}
                canvas.DrawRoundRect(rect, radius, radius, selectionOverlay)
            End Using
        End Sub

        ''' <summary>
        ''' Draws target row pulse overlay.
        ''' </summary>
        Private Sub DrawTransferListTransferPulseOverlay(ByVal canvas As SKCanvas, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan, ByVal availablePanel As Boolean, ByVal accent As SKColor)
            If canvas Is Nothing OrElse plan Is Nothing OrElse Not IsTransferListTransferPulseActive() OrElse _transferPulsePanelAvailable <> availablePanel Then Return
            Dim rowRect As SKRect = ResolveTransferListVisibleRowRect(availablePanel, _transferPulseIndex, plan, dpi)
            If rowRect.Width <= 1.0F OrElse rowRect.Height <= 1.0F Then Return

            Dim progress As Single = DRAVOLIOMotionSystem.ClampProgress(_transferPulseProgress)
            ' The pulse starts 3 times dpi larger on each side at alpha 74 and shrinks and fades
            ' to the row bounds and zero. Example: progress 0.5 at dpi 1 gives 1.5 px outset and
            ' alpha 37.
            Dim pulseInset As Single = (1.0F - progress) * 3.0F * dpi
            Dim rect As SKRect = PixelSnap.SnapRect(New SKRect(rowRect.Left - pulseInset, rowRect.Top - pulseInset, rowRect.Right + pulseInset, rowRect.Bottom + pulseInset), dpi)
            Dim alpha As Byte = CByte(Math.Max(0, Math.Min(74, CInt(74.0F * (1.0F - progress)))))
            ' At full progress alpha reaches 0 and nothing is drawn.
            If alpha = 0 Then Return

            Dim radius As Single = Math.Max(6.0F * dpi, rect.Height * 0.34F)
            Using pulseOverlay As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(alpha), .BlendMode = SKBlendMode.SrcOver}
                canvas.DrawRoundRect(rect, radius, radius, pulseOverlay)
            End Using
        End Sub

        ''' <summary>
        ''' Resolves a visible item row rect for transfer-list motion overlays.
        ''' </summary>
        Private Function ResolveTransferListVisibleRowRect(ByVal availablePanel As Boolean, ByVal index As Integer, ByVal plan As DRAVOLIOTransferListLayoutPlan, ByVal dpi As Single) As SKRect
            ' Returns Empty for any row that is not currently drawn; callers skip their overlay
            ' then.
            If plan Is Nothing OrElse index < 0 Then Return SKRect.Empty
            Dim source As List(Of String) = If(availablePanel, _available, _selected)
            If source Is Nothing OrElse index >= source.Count Then Return SKRect.Empty
            Dim panelRect As SKRect = If(availablePanel, _availablePanelRect, _selectedPanelRect)
            If panelRect.Width <= 1.0F OrElse panelRect.Height <= 1.0F Then Return SKRect.Empty

            Dim filter As String = If(availablePanel, _availableFilterText, _selectedFilterText)
            Dim topIndex As Integer = If(availablePanel, _availableTopIndex, _selectedTopIndex)
            Dim visibleIndexes As List(Of Integer) = BuildVisibleIndexes(source, filter)
            If visibleIndexes.Count <= 0 Then Return SKRect.Empty
            ' Same scroll-offset clamp as DrawRows and hit testing.
            Dim safeTop As Integer = Math.Max(0, Math.Min(topIndex, Math.Max(0, visibleIndexes.Count - 1)))
            Dim localRow As Integer = -1
            ' The search starts at the scroll offset, so rows scrolled above the top are not
            ' found.
            For i As Integer = 0 To visibleIndexes.Count - safeTop - 1
                If visibleIndexes(safeTop + i) = index Then
                    localRow = i
                    Exit For
                End If
            Next

            ' Rows past MaxVisibleRows are not drawn, so they have no rect.
            If localRow < 0 OrElse localRow >= plan.MaxVisibleRows Then Return SKRect.Empty
            Dim padding As Single = plan.PanelPaddingPx
            Dim titleHeight As Single = 30.0F * dpi * plan.ResponsiveProfile.ChromeScale
            ' Vertical geometry matches DrawPanel and HitTestRows: padding, title band, gap, then
            ' the optional search box and another gap.
            Dim rowsTop As Single = panelRect.Top + padding + titleHeight + plan.RowGapPx
            If plan.ShowSearch AndAlso plan.SearchHeightPx > 1.0F Then rowsTop += plan.SearchHeightPx + plan.RowGapPx
            Dim rowLeft As Single = panelRect.Left + padding
            Dim rowRight As Single = panelRect.Right - padding
            Dim rowTop As Single = rowsTop + localRow * (plan.RowHeightPx + plan.RowGapPx)
            Dim rowBottom As Single = rowTop + plan.RowHeightPx
            ' A row ending past the bottom padding, allowing the same half-pixel tolerance as
            ' DrawRows, is not drawn and returns Empty.
            If rowBottom > panelRect.Bottom - padding + 0.5F * dpi Then Return SKRect.Empty
            Return PixelSnap.SnapRect(New SKRect(rowLeft, rowTop, rowRight, rowBottom), dpi)
        End Function

        ''' <summary>
        ''' Linearly interpolates rectangles for transfer-list row motion.
        ''' </summary>
        Private Shared Function LerpRect(ByVal fromRect As SKRect, ByVal toRect As SKRect, ByVal progress As Single) As SKRect
            ' Each edge moves linearly from its start toward its end. Example: a top going from
            ' 100 to 164 at progress 0.25 lands at 116.
            Dim p As Single = DRAVOLIOMotionSystem.ClampProgress(progress)
            Return New SKRect(
                fromRect.Left + (toRect.Left - fromRect.Left) * p,
                fromRect.Top + (toRect.Top - fromRect.Top) * p,
                fromRect.Right + (toRect.Right - fromRect.Right) * p,
                fromRect.Bottom + (toRect.Bottom - fromRect.Bottom) * p)
        End Function

        ''' <summary>
        ''' Disposes Transfer list resources.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Both motion runners are disposed and their state reset before base disposal, so
            ' neither keeps running once the control is disposed.
            StopTransferListSelectionMotion(True)
            StopTransferListTransferPulse(True)
            MyBase.Dispose(disposing)
        End Sub

#End Region

    End Class

End Namespace
