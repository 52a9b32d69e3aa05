' Paints a property grid onto a SkiaSharp canvas from rows whose rectangles the caller supplies.
' Draw validates its inputs, opens a render scope for the grid's layers and paints the card
' surface and title. It then clips to the grid area and draws either an empty-state message or
' each visible row. Rows are category headers with a collapsed/expanded tag, or entries with a
' name cell, a value cell and a kind pill; Boolean entries get a switch in place of the pill.
' Selection and hover are translucent fills of the theme accent, and an optional selection motion
' slides one highlight between two entry rows by a 0 to 1 progress. Colors come from resolver
' functions that fall back to fixed colors when a theme part is absent, and all row text goes
' through DrawClippedText so it stays inside its cell.
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.General
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Values

Namespace Components
    ''' <summary>Friend SkiaSharp renderer for the DRAVOLIO PropertyGrid foundation.</summary>
#Disable Warning IDE1006
    Friend NotInheritable Class DRAVOLIOPropertyGridRenderer
#Enable Warning IDE1006
        ''' <summary>
        ''' The motion arguments default to an inactive state with progress 1, so callers that do
        ''' not animate only pass the first eight arguments.
        ''' </summary>
        Friend Sub Draw(canvas As SKCanvas,
                        ctx As DRAVOLIOThemeContext,
                        boundsPx As SKRect,
                        title As String,
                        rows As IReadOnlyList(Of DRAVOLIOPropertyGridRenderRow),
                        selectedIndex As Integer,
                        hoverIndex As Integer,
                        contract As DRAVOLIOResolvedComponentContract,
                        Optional metricDpi As Single = 0.0F,
                        Optional selectionMotionActive As Boolean = False,
                        Optional selectionMotionFromIndex As Integer = -1,
                        Optional selectionMotionToIndex As Integer = -1,
                        Optional selectionMotionProgress As Single = 1.0F)
            ' A missing canvas or theme context draws nothing, but a missing contract throws. Draw
            ' also returns silently for bounds of 1 px or less in either direction.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            ' The same five layers are declared when the scope is created and then passed to
            ' RequireAnyLayer, before any painting starts.
            Dim renderScope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOPropertyGrid)(
                "DRAVOLIOPropertyGridRenderer",
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed,
                DRAVOLIORenderLayer.Focus)

            renderScope.RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed,
                DRAVOLIORenderLayer.Focus)

            ' An explicit metricDpi above zero takes precedence over the context's DPI. Both paths
            ' go through SafeDpi before any token is converted to pixels.
            Dim dpi = If(metricDpi > 0.0F, PixelSnap.SafeDpi(metricDpi), PixelSnap.SafeDpi(ctx.Dpi))
            Dim surfaceRect = PixelSnap.SnapRectHalf(boundsPx)
            ' Surface and title are painted before the clip is set, so they can use the whole
            ' snapped bounds. Only the rows are confined to the grid rectangle.
            DrawSurface(canvas, ctx, surfaceRect, dpi)
            DrawTitle(canvas, ctx, surfaceRect, title, dpi)

            Dim gridRect = DRAVOLIOPropertyGridTokens.ResolveGridRect(surfaceRect, dpi)
            If gridRect.Width <= 1.0F OrElse gridRect.Height <= 1.0F Then Return

            ' Save and Restore bracket the clip so it does not leak into whatever the caller draws
            ' next. Both empty-state and row painting happen inside that bracket.
            canvas.Save()
            canvas.ClipRect(gridRect, SKClipOperation.Intersect, antialias:=False)

            ' A null list and an empty list both show the "No properties" message.
            If rows Is Nothing OrElse rows.Count = 0 Then
                DrawEmptyState(canvas, ctx, gridRect, dpi)
            Else
                DrawRows(canvas, ctx, gridRect, rows, selectedIndex, hoverIndex, dpi,
                         selectionMotionActive, selectionMotionFromIndex, selectionMotionToIndex,
                         selectionMotionProgress)
            End If

            canvas.Restore()
        End Sub

        Private Shared Sub DrawSurface(canvas As SKCanvas,
                                       ctx As DRAVOLIOThemeContext,
                                       rect As SKRect,
                                       dpi As Single)
            ' The corner radius is 13 logical px converted to pixels, never below 1. The same
            ' radius is used by the gateway and by the fallback.
            Dim radius = Math.Max(1.0F, DRAVOLIOPropertyGridTokens.ToPx(13.0F, dpi))
            ' When the gateway reports that it drew the card surface, nothing else is painted. The
            ' gradient below is used only when it returns False.
            If DRAVOLIOSurfaceMaterialComponentGateway.TryDrawCardViewportSurface(
                canvas, ctx, rect, "auto", dpi, radius, 1.0F, 3, 2, DRAVOLIOSurfaceFrameStrength.Level3) Then
                Return
            End If

            Dim frameTheme = ResolveFrameTheme(ctx)
            ' Without a frame theme, fixed light colors stand in for the surface gradient and
            ' border.
            Dim topColor = If(frameTheme Is Nothing, New SKColor(248, 250, 252, 255), frameTheme.SurfaceTop)
            Dim bottomColor = If(frameTheme Is Nothing, New SKColor(235, 240, 248, 255), frameTheme.SurfaceBot)
            Dim borderColor = If(frameTheme Is Nothing, New SKColor(190, 200, 214, 160), frameTheme.BorderHairline)

            ' The vertical gradient runs from the top edge to the bottom edge of the rect. Clamp
            ' holds the end colors outside that span.
            Using shader = SKShader.CreateLinearGradient(
                    New SKPoint(rect.Left, rect.Top),
                    New SKPoint(rect.Left, rect.Bottom),
                    New SKColor() {topColor, bottomColor},
                    Nothing,
                    SKShaderTileMode.Clamp)
                Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Shader = shader},
                      stroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .Color = borderColor, .StrokeWidth = Math.Max(1.0F, dpi)}
                    canvas.DrawRoundRect(rect, radius, radius, fill)
                    canvas.DrawRoundRect(rect, radius, radius, stroke)
                End Using
            End Using
        End Sub

        Private Shared Sub DrawTitle(canvas As SKCanvas,
                                     ctx As DRAVOLIOThemeContext,
                                     surfaceRect As SKRect,
                                     title As String,
                                     dpi As Single)
            ' No title is drawn when the context has no typography or the Title style yields no
            ' paint.
            If ctx.Typography Is Nothing Then Return
            Dim text = (If(title, String.Empty)).Trim()
            ' A null or whitespace-only title falls back to "Properties".
            If text.Length = 0 Then text = "Properties"

            Dim paint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Title, ResolvePrimaryText(ctx))
            If paint Is Nothing Then Return

            ' The title is placed 10 logical px in from the left and its baseline 25 logical px
            ' below the top of the surface. It is not clipped, so a long title can run past the
            ' card.
            Dim x = surfaceRect.Left + DRAVOLIOPropertyGridTokens.ToPx(10.0F, dpi)
            Dim baseline = surfaceRect.Top + DRAVOLIOPropertyGridTokens.ToPx(25.0F, dpi)
            DRAVOLIOShapedText.Draw(canvas, text, x, baseline, paint)
        End Sub

        Private Shared Sub DrawEmptyState(canvas As SKCanvas,
                                          ctx As DRAVOLIOThemeContext,
                                          gridRect As SKRect,
                                          dpi As Single)
            If ctx.Typography Is Nothing Then Return
            Dim paint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, ResolveMutedText(ctx))
            If paint Is Nothing Then Return
            Dim text = "No properties"
            Dim width = DRAVOLIOShapedText.MeasureWidth(text, paint)
            ' The text is centered horizontally. When it is wider than the grid, the offset clamps
            ' to 0 and the text starts at the left edge. The baseline sits at the vertical middle
            ' of the grid.
            DRAVOLIOShapedText.Draw(canvas, text, gridRect.Left + Math.Max(0.0F, (gridRect.Width - width) / 2.0F),
                               gridRect.Top + gridRect.Height / 2.0F, paint)
        End Sub

        Private Shared Sub DrawRows(canvas As SKCanvas,
                                    ctx As DRAVOLIOThemeContext,
                                    gridRect As SKRect,
                                    rows As IReadOnlyList(Of DRAVOLIOPropertyGridRenderRow),
                                    selectedIndex As Integer,
                                    hoverIndex As Integer,
                                    dpi As Single,
                                    selectionMotionActive As Boolean,
                                    selectionMotionFromIndex As Integer,
                                    selectionMotionToIndex As Integer,
                                    selectionMotionProgress As Single)
            ' All colors are resolved once per call. The selected and hover fills are the accent
            ' at alpha 38 and 22 out of 255, so selection reads stronger than hover.
            Dim frameTheme = ResolveFrameTheme(ctx)
            Dim separatorColor = If(frameTheme Is Nothing, New SKColor(180, 190, 204, 130), frameTheme.SeparatorHairline)
            Dim selectedFill = ResolveAccent(ctx).WithAlpha(38)
            Dim hoverFill = ResolveAccent(ctx).WithAlpha(22)
            Dim categoryFill = If(frameTheme Is Nothing, New SKColor(224, 232, 242, 210), frameTheme.SurfaceBot.WithAlpha(210))
            Dim textPrimary = ResolvePrimaryText(ctx)
            Dim textMuted = ResolveMutedText(ctx)

            Using separatorPaint As New SKPaint() With {
                    .IsAntialias = False,
                    .Style = SKPaintStyle.Stroke,
                    .Color = separatorColor,
                    .StrokeWidth = Math.Max(1.0F, dpi)},
                  fillPaint As New SKPaint() With {
                    .IsAntialias = False,
                    .Style = SKPaintStyle.Fill}
                Dim labelPaint = If(ctx.Typography Is Nothing, Nothing, ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, textPrimary))
                Dim mutedLabelPaint = If(ctx.Typography Is Nothing, Nothing, ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, textMuted))
                Dim smallPaint = If(ctx.Typography Is Nothing, Nothing, ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, textPrimary))
                ' All three text paints must exist. Otherwise nothing is drawn: no fills,
                ' separators or motion overlay.
                If labelPaint Is Nothing OrElse mutedLabelPaint Is Nothing OrElse smallPaint Is Nothing Then Return

                For Each row In rows
                    If row Is Nothing Then Continue For
                    ' Rows lying wholly above or below the grid are skipped. A row that only
                    ' partly overlaps is drawn and cut off by the clip set in Draw.
                    If row.RowRectPx.Bottom < gridRect.Top OrElse row.RowRectPx.Top > gridRect.Bottom Then Continue For

                    If row.IsCategory Then
                        fillPaint.Color = categoryFill
                        canvas.DrawRect(PixelSnap.SnapRectHalf(row.RowRectPx), fillPaint)
                        DrawCategoryRow(canvas, ctx, row, smallPaint, textMuted, dpi)
                    Else
                        ' Rows are matched to selection and hover by EntryIndex, not by position
                        ' in the list. While a motion is active, the static selected fill is left
                        ' off both endpoints so the sliding overlay is the only selection
                        ' highlight. An endpoint that is also the hover index still gets the hover
                        ' fill through the ElseIf.
                        If row.EntryIndex = selectedIndex AndAlso
                           Not IsSelectionMotionEndpoint(row.EntryIndex, selectionMotionActive,
                                selectionMotionFromIndex, selectionMotionToIndex) Then
                            fillPaint.Color = selectedFill
                            canvas.DrawRect(PixelSnap.SnapRectHalf(row.RowRectPx), fillPaint)
                        ElseIf row.EntryIndex = hoverIndex Then
                            fillPaint.Color = hoverFill
                            canvas.DrawRect(PixelSnap.SnapRectHalf(row.RowRectPx), fillPaint)
                        End If

                        DrawClippedText(canvas, row.Name, row.NameRectPx, labelPaint, dpi)
                        DrawValueCell(canvas, ctx, row, row.ValueRectPx, mutedLabelPaint, textMuted, ResolveAccent(ctx), dpi)
                        ' A vertical separator at the left edge of the value cell divides name and
                        ' value. Category rows do not get one.
                        canvas.DrawLine(row.ValueRectPx.Left, row.RowRectPx.Top, row.ValueRectPx.Left, row.RowRectPx.Bottom, separatorPaint)
                    End If
                    ' Every drawn row, category or entry, gets a bottom separator across its full
                    ' width.
                    canvas.DrawLine(row.RowRectPx.Left, row.RowRectPx.Bottom, row.RowRectPx.Right, row.RowRectPx.Bottom, separatorPaint)
                Next

                ' The overlay is drawn after the loop, so it sits on top of the fills, text and
                ' separators of all rows, still inside the grid clip.
                DrawSelectionMotionOverlay(canvas, rows, selectionMotionActive, selectionMotionFromIndex, selectionMotionToIndex,
                                           selectionMotionProgress, selectedFill, dpi)
            End Using
        End Sub

        Private Shared Function IsSelectionMotionEndpoint(entryIndex As Integer,
                                                          motionActive As Boolean,
                                                          fromIndex As Integer,
                                                          toIndex As Integer) As Boolean
            ' Without an active motion, no row counts as an endpoint and the normal selected fill
            ' applies.
            Return motionActive AndAlso (entryIndex = fromIndex OrElse entryIndex = toIndex)
        End Function

        Private Shared Function ResolveMotionRowRect(rows As IReadOnlyList(Of DRAVOLIOPropertyGridRenderRow),
                                                     entryIndex As Integer) As SKRect
            ' Returns the rectangle of the first non-category row with this EntryIndex. A negative
            ' index, a null list or no match yields SKRect.Empty, which the overlay treats as "do
            ' not draw".
            If rows Is Nothing OrElse entryIndex < 0 Then Return SKRect.Empty
            For Each row In rows
                If row Is Nothing OrElse row.IsCategory OrElse row.EntryIndex <> entryIndex Then Continue For
                Return row.RowRectPx
            Next
            Return SKRect.Empty
        End Function

        Private Shared Sub DrawSelectionMotionOverlay(canvas As SKCanvas,
                                                      rows As IReadOnlyList(Of DRAVOLIOPropertyGridRenderRow),
                                                      motionActive As Boolean,
                                                      fromIndex As Integer,
                                                      toIndex As Integer,
                                                      progressValue As Single,
                                                      selectedFill As SKColor,
                                                      dpi As Single)
            If canvas Is Nothing OrElse Not motionActive Then Return

            Dim fromRect As SKRect = ResolveMotionRowRect(rows, fromIndex)
            Dim toRect As SKRect = ResolveMotionRowRect(rows, toIndex)
            ' If either end has no matching entry row, the overlay is skipped entirely rather than
            ' sliding from or to an unknown position.
            If fromRect.IsEmpty OrElse toRect.IsEmpty Then Return

            ' Progress is clamped to 0..1 before interpolating, so an overshoot such as 1.3 parks
            ' the highlight on the target row. Each edge is interpolated on its own. For example,
            ' a from top of 100 and a to top of 160 at t = 0.25 give a top of 115.
            Dim t As Single = Math.Max(0.0F, Math.Min(1.0F, progressValue))
            Dim movingRect As New SKRect(
                fromRect.Left + (toRect.Left - fromRect.Left) * t,
                fromRect.Top + (toRect.Top - fromRect.Top) * t,
                fromRect.Right + (toRect.Right - fromRect.Right) * t,
                fromRect.Bottom + (toRect.Bottom - fromRect.Bottom) * t)
            Using fillPaint As New SKPaint() With {
                    .IsAntialias = False,
                    .Style = SKPaintStyle.Fill,
                    .Color = selectedFill
                }
                canvas.DrawRect(PixelSnap.SnapRectHalf(movingRect), fillPaint)
            End Using
        End Sub

        Private Shared Sub DrawCategoryRow(canvas As SKCanvas,
                                           ctx As DRAVOLIOThemeContext,
                                           row As DRAVOLIOPropertyGridRenderRow,
                                           paint As SKPaint,
                                           mutedText As SKColor,
                                           dpi As Single)
            Dim nameRect = row.NameRectPx
            DrawClippedText(canvas, row.Name, nameRect, paint, dpi)
            ' The collapsed/expanded tag occupies the rightmost 72 logical px of the row, full row
            ' height. It is drawn in the Micro style and muted color, and only when that paint
            ' exists.
            Dim stateRect As New SKRect(row.RowRectPx.Right - DRAVOLIOPropertyGridTokens.ToPx(72.0F, dpi), row.RowRectPx.Top, row.RowRectPx.Right, row.RowRectPx.Bottom)
            Dim statePaint = If(ctx.Typography Is Nothing, Nothing, ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, mutedText))
            If statePaint IsNot Nothing Then DrawClippedText(canvas, If(row.IsCategoryCollapsed, "collapsed", "expanded"), stateRect, statePaint, dpi)
        End Sub

        Private Shared Sub DrawValueCell(canvas As SKCanvas,
                                         ctx As DRAVOLIOThemeContext,
                                         row As DRAVOLIOPropertyGridRenderRow,
                                         valueRect As SKRect,
                                         valuePaint As SKPaint,
                                         mutedText As SKColor,
                                         accent As SKColor,
                                         dpi As Single)
            ' Dispatch is by exact, case-sensitive kind name. Only "BooleanValue" takes the switch
            ' path, which draws no kind pill and no read-only tag.
            If row.KindName = "BooleanValue" Then
                DrawBooleanValue(canvas, ctx, row, valueRect, mutedText, accent, dpi)
                Return
            End If

            ' The pill is 72 logical px wide, but never more than 34% of the value cell. For
            ' example, if ToPx(72) gives 72 and the cell is 150 px wide, the pill is 51 px.
            Dim pillWidth = Math.Min(DRAVOLIOPropertyGridTokens.ToPx(72.0F, dpi), valueRect.Width * 0.34F)
            ' The pill is inset 6 logical px from the right edge and 5 from the top and bottom.
            Dim pillRect As New SKRect(valueRect.Right - pillWidth - DRAVOLIOPropertyGridTokens.ToPx(6.0F, dpi),
                                       valueRect.Top + DRAVOLIOPropertyGridTokens.ToPx(5.0F, dpi),
                                       valueRect.Right - DRAVOLIOPropertyGridTokens.ToPx(6.0F, dpi),
                                       valueRect.Bottom - DRAVOLIOPropertyGridTokens.ToPx(5.0F, dpi))
            ' For editable rows, the value text ends 4 logical px before the pill. For read-only
            ' rows, it ends 64 before the pill, which is 4 before the read-only tag.
            Dim textRect As New SKRect(valueRect.Left, valueRect.Top, If(row.IsEditable, pillRect.Left, pillRect.Left - DRAVOLIOPropertyGridTokens.ToPx(60.0F, dpi)) - DRAVOLIOPropertyGridTokens.ToPx(4.0F, dpi), valueRect.Bottom)
            DrawClippedText(canvas, row.ValueText, textRect, valuePaint, dpi)
            ' The pill is tinted with the accent for editable rows and with the muted color for
            ' read-only rows.
            DrawKindPill(canvas, ctx, row.KindName, pillRect, If(row.IsEditable, accent, mutedText), dpi)
            If Not row.IsEditable Then
                ' The read-only tag takes 60 to 4 logical px left of the kind pill. It is drawn
                ' after the value text, which is clipped to end before it.
                Dim readOnlyRect As New SKRect(pillRect.Left - DRAVOLIOPropertyGridTokens.ToPx(60.0F, dpi), pillRect.Top, pillRect.Left - DRAVOLIOPropertyGridTokens.ToPx(4.0F, dpi), pillRect.Bottom)
                DrawKindPill(canvas, ctx, "read-only", readOnlyRect, mutedText, dpi)
            End If
        End Sub

        Private Shared Sub DrawBooleanValue(canvas As SKCanvas,
                                            ctx As DRAVOLIOThemeContext,
                                            row As DRAVOLIOPropertyGridRenderRow,
                                            valueRect As SKRect,
                                            mutedText As SKColor,
                                            accent As SKColor,
                                            dpi As Single)
            ' The switch track is 42 by 20 logical px, 8 in from the right edge of the value cell
            ' and centered vertically on it.
            Dim switchWidth = DRAVOLIOPropertyGridTokens.ToPx(42.0F, dpi)
            Dim switchHeight = DRAVOLIOPropertyGridTokens.ToPx(20.0F, dpi)
            Dim switchRect As New SKRect(valueRect.Right - switchWidth - DRAVOLIOPropertyGridTokens.ToPx(8.0F, dpi),
                                        valueRect.MidY - switchHeight * 0.5F,
                                        valueRect.Right - DRAVOLIOPropertyGridTokens.ToPx(8.0F, dpi),
                                        valueRect.MidY + switchHeight * 0.5F)
            ' Only the text "True" in any letter case counts as on. Any other value, including
            ' null, shows the switch off.
            Dim isTrue = String.Equals(row.ValueText, Boolean.TrueString, StringComparison.OrdinalIgnoreCase)
            Using trackPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = If(isTrue AndAlso row.IsEditable, accent.WithAlpha(88), mutedText.WithAlpha(42))
                  }
                canvas.DrawRoundRect(switchRect, switchHeight * 0.5F, switchHeight * 0.5F, trackPaint)
            End Using

            ' The thumb is 4 logical px smaller than the track height and sits 2 logical px from
            ' the left end when off, or from the right end when on.
            Dim thumbDiameter = switchHeight - DRAVOLIOPropertyGridTokens.ToPx(4.0F, dpi)
            Dim thumbX = If(isTrue, switchRect.Right - thumbDiameter - DRAVOLIOPropertyGridTokens.ToPx(2.0F, dpi), switchRect.Left + DRAVOLIOPropertyGridTokens.ToPx(2.0F, dpi))
            Using thumbPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = If(row.IsEditable, accent.WithAlpha(210), mutedText.WithAlpha(150))
                  }
                canvas.DrawOval(New SKRect(thumbX, switchRect.MidY - thumbDiameter * 0.5F, thumbX + thumbDiameter, switchRect.MidY + thumbDiameter * 0.5F), thumbPaint)
            End Using

            Dim textRect As New SKRect(valueRect.Left, valueRect.Top, switchRect.Left - DRAVOLIOPropertyGridTokens.ToPx(8.0F, dpi), valueRect.Bottom)
            ' The On/Off label ends 8 logical px before the switch. If the context has no
            ' typography, the paint is Nothing and DrawClippedText skips the label.
            Dim paint = If(ctx.Typography Is Nothing, Nothing, ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, mutedText))
            DrawClippedText(canvas, If(isTrue, "On", "Off"), textRect, paint, dpi)
        End Sub

        Private Shared Sub DrawKindPill(canvas As SKCanvas,
                                        ctx As DRAVOLIOThemeContext,
                                        text As String,
                                        rect As SKRect,
                                        color As SKColor,
                                        dpi As Single)
            ' Rects of 4 px or less in either direction are skipped, so pills squeezed by a narrow
            ' cell disappear instead of drawing a sliver.
            If rect.Width <= 4.0F OrElse rect.Height <= 4.0F Then Return
            Using fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = color.WithAlpha(28)
            }
                ' The pill is a capsule: the corner radius is half the height. Its fill is the
                ' given color at alpha 28, and its text is the same color at alpha 180.
                canvas.DrawRoundRect(rect, rect.Height * 0.5F, rect.Height * 0.5F, fillPaint)
            End Using

            Dim paint = If(ctx.Typography Is Nothing, Nothing, ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, color.WithAlpha(180)))
            If paint IsNot Nothing Then DrawClippedText(canvas, NormalizeKindText(text), rect, paint, dpi)
        End Sub

        Private Shared Function NormalizeKindText(value As String) As String
            ' Four known kind names map to short labels. Any other name is lower-cased, so
            ' "TextValue" shows as "textvalue", and null becomes an empty string.
            Select Case If(value, String.Empty)
                Case "BooleanValue" : Return "bool"
                Case "DateTimeText" : Return "date"
                Case "EnumValue" : Return "enum"
                Case "ObjectText" : Return "object"
                Case Else : Return If(value, String.Empty).ToLowerInvariant()
            End Select
        End Function

        Private Shared Sub DrawClippedText(canvas As SKCanvas,
                                           text As String,
                                           rect As SKRect,
                                           paint As SKPaint,
                                           dpi As Single)
            ' Nothing is drawn without a canvas or paint, or when the rect is 1 px or less in
            ' either direction.
            If canvas Is Nothing OrElse paint Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            Dim value = If(text, String.Empty)

            ' The baseline is the larger of 18 logical px and half the rect height plus 5, both
            ' measured from the top. Assuming ToPx returns its input, a 24 px cell gives max(18,
            ' 17) = 18 and a 40 px cell gives max(18, 25) = 25.
            Dim baseline As Single = rect.Top + Math.Max(
                DRAVOLIOPropertyGridTokens.ToPx(18.0F, dpi),
                rect.Height / 2.0F + DRAVOLIOPropertyGridTokens.ToPx(5.0F, dpi))

            ' The clip is pushed and popped around each label, so text longer than its cell is cut
            ' at the cell edge. The text starts 8 logical px in from the left.
            canvas.Save()
            canvas.ClipRect(rect, SKClipOperation.Intersect, antialias:=False)
            DRAVOLIOShapedText.Draw(canvas, value,
                               rect.Left + DRAVOLIOPropertyGridTokens.ToPx(8.0F, dpi),
                               baseline, paint)
            canvas.Restore()
        End Sub

        Private Shared Function ResolveFrameTheme(ctx As DRAVOLIOThemeContext) As IMASFrameSurfaceTheme
            ' Returns Nothing when there is no context or theme. Every caller then falls back to
            ' its own fixed colors.
            Return If(ctx Is Nothing OrElse ctx.Theme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Families(ctx.Theme).FrameSurface)
        End Function

        Private Shared Function ResolvePrimaryText(ctx As DRAVOLIOThemeContext) As SKColor
            ' Falls back to a fixed dark slate when the context has no text color theme.
            ' ResolveMutedText below follows the same pattern with a lighter gray.
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing, ctx.TextColorTheme.PrimaryText, New SKColor(38, 46, 60, 255))
        End Function

        Private Shared Function ResolveMutedText(ctx As DRAVOLIOThemeContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing, ctx.TextColorTheme.MutedText, New SKColor(88, 98, 114, 255))
        End Function

        Private Shared Function ResolveAccent(ctx As DRAVOLIOThemeContext) As SKColor
            ' Falls back to a fixed blue when no brand theme is present. Selection, hover,
            ' editable pills and the on-state switch all derive from this one color.
            Return If(ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing, ctx.BrandTheme.BrandPrimary, New SKColor(70, 128, 220, 255))
        End Function
    End Class
End Namespace
