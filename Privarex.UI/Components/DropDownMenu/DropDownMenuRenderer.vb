' Paints an open dropdown menu onto a SkiaSharp canvas, one panel per entry in the menu state's
' PanelRects, where each index is a level that also selects that level's rows, scroll offset and
' content height. Render checks its inputs and layers and then hands open menus to DrawPanels. For
' each panel, DrawPanels draws the popup frame, clips to the rounded panel and walks the rows top
' to bottom. Each visible row gets an interaction overlay, a fading motion pulse, its label, its
' shortcut and either a chevron or a check mark. Scroll edge lines are drawn last. The shared
' _icon paint and the frame painter belong to the renderer and are released in Dispose.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components.DropDownMenu

    ''' <summary>
    ''' Internal dropdown renderer.
    ''' Draws popup surfaces, menu content, hover/press/focus overlays,
    ''' separators and submenu chevrons.
    ''' </summary>
    Friend NotInheritable Class DropDownMenuRenderer
        Implements IDisposable

        ''' <summary>
        ''' Shared ReadOnly initializers run in the order they are written, so this contract must
        ''' stay above _scope, which reads it while it is built.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIODropDownMenuFloatContract))

        ''' <summary>
        ''' Resolved once for the type. The layers listed here are the ones Render later checks with
        ''' RequireAnyLayer.
        ''' </summary>
        Private Shared ReadOnly _scope As DRAVOLIOContractRenderScope =
        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIODropDownMenuFloatContract)(
            "DropDownMenuRenderer",
            _contract,
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.FloatingChrome,
            DRAVOLIORenderLayer.Shadow,
            DRAVOLIORenderLayer.Text,
            DRAVOLIORenderLayer.Hover,
            DRAVOLIORenderLayer.Pressed,
            DRAVOLIORenderLayer.Focus)

        ''' <summary>
        ''' Stroke paint reused by DrawChevron and DrawCheckMark. Each of them sets StrokeWidth,
        ''' Shader and Color before drawing, so nothing from an earlier icon carries over.
        ''' </summary>
        Private ReadOnly _icon As New SKPaint With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeCap = SKStrokeCap.Round,
            .StrokeJoin = SKStrokeJoin.Round
        }

        Private ReadOnly _frameSurface As New DRAVOLIOSurfaceFramePainter()
        Private ReadOnly _interactionResolver As New DropDownMenuInteractionResolver()

        ''' <summary>
        ''' Set by Dispose. Render returns early once it is True, so the disposed _icon paint is
        ''' never used.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Can be called more than once, because later calls return at once. Each owned resource is
        ''' released in its own Try block, so a failure while disposing _icon still lets
        ''' _frameSurface be disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                _icon.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose),
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Menus\Reusable\Rendering\DropDownMenuRenderer.vb",
                53)
            End Try

            Try
                _frameSurface.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose),
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Menus\Reusable\Rendering\DropDownMenuRenderer.vb",
                59)
            End Try
        End Sub

        ''' <summary>
        ''' Entry point for painting. It returns quietly on a null canvas, theme context or state,
        ''' and after disposal. A closed menu draws nothing at all.
        ''' </summary>
        Friend Sub Render(canvas As SKCanvas,
                          ctx As DRAVOLIOThemeContext,
                          dpi As Single,
                          m As DropDownMenuState)

            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse m Is Nothing Then Return

            ' Runs before any drawing, so the layer check holds even when the menu turns out to be
            ' closed.
            _scope.RequireAnyLayer(DRAVOLIORenderLayer.Surface,
                                   DRAVOLIORenderLayer.FloatingChrome,
                                   DRAVOLIORenderLayer.Shadow,
                                   DRAVOLIORenderLayer.Text)

            ' The dpi is normalized once here, and this normalized value is the one passed down to
            ' all of the drawing helpers.
            dpi = PixelSnap.SafeDpi(dpi)

            If m.IsOpen Then
                DrawPanels(canvas, ctx, dpi, m)
            End If
        End Sub

        ''' <summary>
        ''' Draws every panel level in index order, so later levels are painted over earlier ones
        ''' where they overlap. All row geometry is scaled by dpi. For example, at dpi 1.5 a row is
        ''' 42 px tall and the chevron column is 33 px wide.
        ''' </summary>
        Private Sub DrawPanels(canvas As SKCanvas,
                               ctx As DRAVOLIOThemeContext,
                               dpi As Single,
                               m As DropDownMenuState)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse m Is Nothing Then Return
            ' With no panel rectangles there is nothing to place the rows in, so nothing is drawn.
            If m.PanelRects Is Nothing OrElse m.PanelRects.Count = 0 Then Return

            Dim theme = ctx.Theme
            If theme Is Nothing Then Return
            ' Without a menu theme, none of the colors used below can be resolved, so the whole
            ' draw is skipped.
            Dim menuTheme = DRAVOLIOAppThemeContracts.Families(theme).Menu
            If menuTheme Is Nothing Then Return

            ' padY is used as the horizontal inset of row content from the panel's left and right
            ' edges. menuVisualPadY is the vertical gap between the panel edge and the first or
            ' last row.
            Dim padY = 9.0F * dpi
            Dim menuVisualPadY = 6.0F * dpi
            Dim rowH = 28.0F * dpi
            Dim separatorH = 1.0F * dpi
            Dim chevPadX = 22.0F * dpi

            ' Computed once per call and shared by every panel's SnapBaseRect, so all levels snap
            ' in the same way.
            Dim surfaceInteractionMetrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi)

            For level As Integer = 0 To m.PanelRects.Count - 1
                Dim pr = m.PanelRects(level)
                ' Degenerate panels of 1 px or less are skipped. The check runs again after
                ' snapping, because snapping can shrink a rectangle below that size.
                If pr.IsEmpty OrElse pr.Width <= 1.0F OrElse pr.Height <= 1.0F Then Continue For

                pr = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(pr, surfaceInteractionMetrics)
                If pr.IsEmpty OrElse pr.Width <= 1.0F OrElse pr.Height <= 1.0F Then Continue For

                Dim panelRadius = DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, pr, dpi)
                panelRadius = PixelSnap.SafeRadius(panelRadius)
                ' Rows, scroll offset and content height are all looked up by the same level index
                ' as PanelRects, so these collections are expected to line up by position.
                Dim rows = ResolveRowsForLevel(m, level)
                ' These indices let the first and last real items stretch their overlay to the
                ' panel's top and bottom edges. Both are -1 when a level has only separators or
                ' null rows, and then no row matches.
                Dim firstInteractiveRow = FindFirstNonSeparatorRow(rows)
                Dim lastInteractiveRow = FindLastNonSeparatorRow(rows)
                ' This spec is only used as the fallback. The switchable floating surface is tried
                ' first, and the spec-driven frame is drawn only when that attempt returns False.
                Dim frameSpec = BuildMenuFrameSpec(menuTheme.Surface)

                If Not _frameSurface.TryDrawSwitchableFloatingPopupSurface(canvas, ctx, pr, panelRadius, dpi) Then
                    _frameSurface.Draw(canvas,
                                       pr,
                                       panelRadius,
                                       dpi,
                                       frameSpec)
                End If

                ' The rounded clip set below must not leak into the next panel or to later
                ' callers. Restore in the Finally block undoes it even if a row draw throws.
                canvas.Save()
                Try
                    Using clip As New SKRoundRect()
                        clip.SetRectRadii(pr, {
                        New SKPoint(panelRadius, panelRadius),
                        New SKPoint(panelRadius, panelRadius),
                        New SKPoint(panelRadius, panelRadius),
                        New SKPoint(panelRadius, panelRadius)
                    })
                        ' Everything drawn after this point is clipped to the panel's rounded
                        ' shape, so rows scrolled partly out of view are cut at the panel edge.
                        canvas.ClipRoundRect(clip, SKClipOperation.Intersect, False)
                    End Using

                    ' Row positions start at the content top minus the scroll offset. For example,
                    ' with pr.Top 100, dpi 1 and offset 30, y starts at 76. The first row then
                    ' spans 76 to 104, which ends above contentTop (106), so it is skipped. The
                    ' second row spans 104 to 132 and is drawn, partly clipped.
                    Dim scrollOffsetPx = m.GetScrollOffsetPx(level)
                    Dim y = pr.Top + menuVisualPadY - scrollOffsetPx
                    Dim contentTop = pr.Top + menuVisualPadY
                    Dim contentBottom = pr.Bottom - menuVisualPadY

                    For i = 0 To rows.Count - 1
                        Dim row = rows(i)
                        ' A null row still takes up a full row height, so the rows after it keep
                        ' their positions.
                        If row Is Nothing Then
                            y += rowH
                            Continue For
                        End If

                        ' A separator advances y only by separatorH, not by rowH. It is drawn only
                        ' when its band overlaps the content area between contentTop and
                        ' contentBottom.
                        If row.Kind = DRAVOLIODropDownMenuNodeKind.Separator Then
                            If y + separatorH >= contentTop AndAlso y <= contentBottom Then
                                DrawSeparator(canvas, pr, y, dpi, menuTheme)
                            End If
                            y += separatorH
                            Continue For
                        End If

                        Dim rowTop = y
                        Dim rowBottom = y + rowH
                        ' Rows that end above the visible content area are skipped but still
                        ' advance y. A row that starts below the area ends the loop, because every
                        ' later row lies further down.
                        If rowBottom < contentTop Then
                            y += rowH
                            Continue For
                        End If
                        If rowTop > contentBottom Then Exit For

                        ' These flags decide whether the overlay rectangle and the overlay shape
                        ' reach the panel's edges.
                        Dim isFirstInteractive = (i = firstInteractiveRow)
                        Dim isLastInteractive = (i = lastInteractiveRow)

                        ' A middle row's overlay is widened by half a separator height at the top
                        ' and bottom. For example, at dpi 1 a row from 106 to 134 gets an overlay
                        ' from 105.5 to 134.5, so neighbouring overlays meet.
                        Dim rowRect = BuildMenuRowOverlayRect(pr,
                                                              rowTop,
                                                              rowBottom,
                                                              isFirstInteractive,
                                                              isLastInteractive,
                                                              dpi,
                                                              separatorH)

                        ' If either the whole menu or this row is disabled, the state is forced to
                        ' Disabled and the resolver's hover, press and selection state is ignored.
                        ' The inverse of this flag is what the text and icon helpers receive as
                        ' menuEnabled.
                        Dim isRowDisabled = (Not m.Enabled OrElse Not row.Enabled)
                        Dim rowState As DRAVOLIOInteractionState = If(isRowDisabled,
                                                                 DRAVOLIOInteractionState.Disabled,
                                                                 _interactionResolver.ResolveRowState(m, level, i))

                        If _interactionResolver.ShouldDrawRowOverlay(rowState) Then
                            _interactionResolver.DrawRowOverlay(canvas,
                                                                ctx,
                                                                dpi,
                                                                rowRect,
                                                                panelRadius,
                                                                isFirstInteractive,
                                                                isLastInteractive,
                                                                rowState,
                                                                m.Enabled,
                                                                menuTheme.ItemSurface)
                        End If

                        ' The pulse radius is at least 4*dpi and at most the smaller of the panel
                        ' radius and 36% of the overlay height. For example, at dpi 1 with a 29 px
                        ' overlay and panel radius 8, Min(8, 10.44) gives 8, and Max(4, 8) gives
                        ' 8.
                        DrawContentMotionPulse(canvas,
                                               ctx,
                                               dpi,
                                               m,
                                               level,
                                               i,
                                               rowRect,
                                               Math.Max(4.0F * dpi, Math.Min(panelRadius, rowRect.Height * 0.36F)),
                                               menuTheme)

                        ' Submenu rows and checked rows keep chevPadX free on the right for their
                        ' icon. A row can set aside shortcut space as well, 72*dpi, whenever it
                        ' has non-blank shortcut text.
                        Dim reservedRightInset = If(row.Kind = DRAVOLIODropDownMenuNodeKind.SubMenu OrElse row.IsChecked,
                                                    chevPadX,
                                                    0.0F)

                        Dim reservedShortcutInset = If(String.IsNullOrWhiteSpace(row.ShortcutText),
                                                       0.0F,
                                                       72.0F * dpi)

                        ' The label area runs from the left inset up to where the reserved
                        ' shortcut and icon space begins. For example, at dpi 1 with a panel from
                        ' 0 to 240, a shortcut and a submenu, the label runs from 9 to 137 and the
                        ' shortcut from 137 to 209.
                        Dim rc = PixelSnap.SnapRectHalf(New SKRect(
                        pr.Left + padY,
                        rowTop,
                        pr.Right - padY - reservedRightInset - reservedShortcutInset,
                        rowBottom))

                        ' Max clamps the shortcut's left edge to the left inset, so on a very
                        ' narrow panel the rectangle does not start left of the content area.
                        Dim shortcutBounds = PixelSnap.SnapRectHalf(New SKRect(
                        Math.Max(pr.Left + padY, pr.Right - padY - reservedRightInset - reservedShortcutInset),
                        rowTop,
                        pr.Right - padY - reservedRightInset,
                        rowBottom))

                        DrawRowText(canvas,
                                    ctx,
                                    dpi,
                                    rowState,
                                    Not isRowDisabled,
                                    menuTheme,
                                    row,
                                    rc)
                        DrawShortcutText(canvas,
                                         ctx,
                                         dpi,
                                         rowState,
                                         Not isRowDisabled,
                                         menuTheme,
                                         row.ShortcutText,
                                         shortcutBounds)

                        ' A submenu row always shows the chevron. A check mark is drawn only for
                        ' non-submenu rows, so a checked submenu shows no check.
                        If row.Kind = DRAVOLIODropDownMenuNodeKind.SubMenu Then
                        DrawChevron(canvas,
                                    ctx,
                                    dpi,
                                    rowState,
                                    Not isRowDisabled,
                                    menuTheme,
                                    pr,
                                    rowTop,
                                    rowH,
                                    padY)
                        ElseIf row.IsChecked Then
                        DrawCheckMark(canvas,
                                      ctx,
                                      dpi,
                                      rowState,
                                      Not isRowDisabled,
                                      menuTheme,
                                      pr,
                                      rowTop,
                                      rowH,
                                      padY)
                        End If

                        ' y only moves forward here, after the whole row is drawn, because every
                        ' geometry value above depends on the row's starting y.
                        y += rowH
                    Next

                    ' Drawn after the rows and still inside the clip, so the edge lines sit on top
                    ' of the row content.
                    DrawScrollEdgeIndicators(canvas,
                                             pr,
                                             dpi,
                                             menuTheme,
                                             scrollOffsetPx,
                                             ResolveContentHeightForLevel(m, level))
                Finally
                    canvas.Restore()
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Draws a fading fill over the single row named by the state's content motion level and
        ''' row index. Its strength follows the motion progress, so the pulse fades out as the
        ''' motion runs.
        ''' </summary>
        Private Shared Sub DrawContentMotionPulse(canvas As SKCanvas,
                                                  ctx As DRAVOLIOThemeContext,
                                                  dpi As Single,
                                                  m As DropDownMenuState,
                                                  level As Integer,
                                                  rowIndex As Integer,
                                                  r As SKRect,
                                                  radius As Single,
                                                  menuTheme As IMASMenuTheme)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse m Is Nothing OrElse menuTheme Is Nothing Then
                Return
            End If

            ' The pulse draws only while motion is active, for this exact level and row, and on an
            ' overlay more than 1 px in each direction.
            If Not m.HasContentMotion OrElse
               m.ContentMotionLevel <> level OrElse
               m.ContentMotionRowIndex <> rowIndex OrElse
               r.Width <= 1.0F OrElse
               r.Height <= 1.0F Then
                Return
            End If

            ' Progress is clamped to the range 0 to 1. A finished motion, with progress 1, draws
            ' nothing.
            Dim progress = Math.Max(0.0F, Math.Min(1.0F, m.ContentMotionProgress))
            If progress >= 1.0F Then Return

            Dim inv = 1.0F - progress
            ' The alpha falls off linearly from 42. For example, progress 0.5 gives 21, and
            ' progress 0.99 gives CInt(0.42), which is 0, so the method returns without drawing.
            Dim alpha = CByte(Math.Max(0, Math.Min(255, CInt(42.0 * inv))))
            If alpha = 0 Then Return

            ' The pulse is inset 2*dpi horizontally and 1*dpi vertically from the overlay
            ' rectangle, so the overlay's edge stays visible around it.
            Dim pr = PixelSnap.SnapRectHalf(New SKRect(r.Left + 2.0F * dpi, r.Top + 1.0F * dpi,
                                                       r.Right - 2.0F * dpi, r.Bottom - 1.0F * dpi))
            If pr.Width <= 1.0F OrElse pr.Height <= 1.0F Then Return

            Dim c = menuTheme.ItemText.Icon.WithAlpha(alpha)

            Using paint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill,
            .Color = c,
            .BlendMode = SKBlendMode.SrcOver
        }
                canvas.DrawRoundRect(pr, radius, radius, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Builds the fallback frame from the theme's menu surface colors. The body keeps mostly
        ''' the theme's own colors, with the top nudged 6% toward mid and the bottom slightly
        ''' darkened. The borders and lift use fixed low alphas over blends of the border and
        ''' surface colors.
        ''' </summary>
        Private Shared Function BuildMenuFrameSpec(surface As DRAVOLIOMenuSurfaceTheme) As DRAVOLIOSurfaceFrameSpec
            Dim topColor = ColorMath.Mix(surface.SurfaceTop, surface.SurfaceMid, 0.06F)
            Dim midColor = surface.SurfaceMid
            Dim bottomColor = ColorMath.Mix(surface.SurfaceBot, ColorMath.TowardBlack(surface.SurfaceBot, 0.08F), 0.12F)
            Dim washColor = ColorMath.Mix(surface.SurfaceMid, surface.SurfaceTop, 0.04F)

            ' The outer, inner and hairline borders are each a blend that is then made mostly
            ' transparent with a fixed alpha, so the frame edge reads as subtle.
            Dim outerColor = ColorMath.WithAlpha(ColorMath.Mix(surface.BorderOuter, surface.SurfaceMid, 0.18F), 44)
            Dim innerColor = ColorMath.WithAlpha(ColorMath.Mix(surface.BorderInner, surface.SurfaceTop, 0.12F), 10)
            Dim hairlineColor = ColorMath.WithAlpha(ColorMath.Mix(surface.BorderOuter, surface.BorderInner, 0.18F), 36)

            Dim liftTopColor = ColorMath.WithAlpha(ColorMath.Mix(surface.SurfaceTop, surface.SurfaceMid, 0.12F), 18)
            Dim liftMidColor = ColorMath.WithAlpha(ColorMath.Mix(surface.SurfaceTop, surface.SurfaceMid, 0.22F), 10)

            ' Cold tint and glow are switched off, with zero alphas and transparent colors. The
            ' lift, outer border, inner border and hairline are all enabled.
            Return New DRAVOLIOSurfaceFrameSpec() With {
            .Body = New DRAVOLIOSurfaceFrameBodySpec() With {
                .TopColor = topColor,
                .MidColor = midColor,
                .BottomColor = bottomColor,
                .WashColor = washColor,
                .DrawColdTint = False,
                .ColdTintColor = SKColors.Transparent,
                .ColdTintAlpha = 0
            },
            .Lift = New DRAVOLIOSurfaceFrameLiftSpec() With {
                .Draw = True,
                .TopColor = liftTopColor,
                .MidColor = liftMidColor,
                .InsetXPx = 5.0F,
                .InsetTopPx = 2.0F,
                .HeightPx = 0.0F
            },
            .Border = New DRAVOLIOSurfaceFrameBorderSpec() With {
                .OuterColor = outerColor,
                .InnerColor = innerColor,
                .HairlineColor = hairlineColor,
                .GlowColor = SKColors.Transparent,
                .OuterStrokePx = 0.9F,
                .InnerStrokePx = 0.7F,
                .HairlineStrokePx = 1.05F,
                .GlowStrokePx = 0.0F,
                .InnerInsetPx = 1.0F,
                .HairlineAlpha = 36,
                .GlowAlpha = 0,
                .GlowBlurSigmaPx = 0.0F,
                .DrawOuter = True,
                .DrawInner = True,
                .DrawHairline = True,
                .DrawGlow = False
            }
        }
        End Function

        ''' <summary>
        ''' Draws the shortcut label right-aligned in its bounds. It uses the color the resolver
        ''' returns for chevrons, which depends on the row's state and enabled flag.
        ''' </summary>
        Private Sub DrawShortcutText(canvas As SKCanvas,
                                     ctx As DRAVOLIOThemeContext,
                                     dpi As Single,
                                     rowState As DRAVOLIOInteractionState,
                                     menuEnabled As Boolean,
                                     menuTheme As IMASMenuTheme,
                                     text As String,
                                     bounds As SKRect)

            ' Blank shortcut text is not drawn. Neither is text whose bounds are 4 px or less in
            ' width or height, for example when a narrow panel squeezes the shortcut column.
            If String.IsNullOrWhiteSpace(text) OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse menuTheme Is Nothing OrElse
               bounds.Width <= 4.0F OrElse bounds.Height <= 4.0F Then Return

            Dim color = _interactionResolver.ResolveChevronColor(ctx, rowState, menuEnabled, menuTheme)

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                text,
                bounds,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                color,
                TypographyTextPrimitives.TextAlign.Right,
                False,
                Nothing,
                0.6F,
                CByte(18),
                CByte(0),
                0.75F,
                Nothing,
                Nothing)

        End Sub

        ''' <summary>
        ''' Draws a one-line rule inset 10*dpi from each side of the panel. It uses the theme's
        ''' outer border color at alpha 40 and no anti-aliasing.
        ''' </summary>
        Private Shared Sub DrawSeparator(canvas As SKCanvas,
                                         panelRect As SKRect,
                                         y As Single,
                                         dpi As Single,
                                         menuTheme As IMASMenuTheme)

            If canvas Is Nothing OrElse menuTheme Is Nothing Then Return

            Dim x0 = panelRect.Left + 10.0F * dpi
            Dim x1 = panelRect.Right - 10.0F * dpi
            ' Adding half of a 1*dpi separator height puts the line in the middle of the separator
            ' band that DrawPanels reserves. For example, at dpi 2 and y 100 the line sits at
            ' about 101, after half-pixel snapping.
            Dim ySep = PixelSnap.SnapHalf(y + 1.0F * dpi * 0.5F)

            Using p As New SKPaint() With {
            .IsAntialias = False,
            .IsDither = False,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
            .Color = menuTheme.Surface.BorderOuter.WithAlpha(40)
        }
                canvas.DrawLine(x0, ySep, x1, ySep, p)
            End Using
        End Sub

        ''' <summary>
        ''' Returns the level's total content height, floored at 0. When the data is missing or the
        ''' level is out of range it returns 0, and DrawScrollEdgeIndicators then draws nothing.
        ''' </summary>
        Private Shared Function ResolveContentHeightForLevel(m As DropDownMenuState, level As Integer) As Single
            If m Is Nothing OrElse m.LevelContentHeightsPx Is Nothing Then Return 0.0F
            If level < 0 OrElse level >= m.LevelContentHeightsPx.Count Then Return 0.0F

            Return Math.Max(0.0F, m.LevelContentHeightsPx(level))
        End Function

        ''' <summary>
        ''' Draws a faint line near the top edge when content is scrolled away above, and near the
        ''' bottom edge when content continues below.
        ''' </summary>
        Private Shared Sub DrawScrollEdgeIndicators(canvas As SKCanvas,
                                                    panelRect As SKRect,
                                                    dpi As Single,
                                                    menuTheme As IMASMenuTheme,
                                                    scrollOffsetPx As Single,
                                                    contentHeightPx As Single)

            If canvas Is Nothing OrElse menuTheme Is Nothing OrElse panelRect.IsEmpty Then Return
            If panelRect.Width <= 1.0F OrElse panelRect.Height <= 1.0F Then Return

            dpi = PixelSnap.SafeDpi(dpi)

            Dim menuVisualPadY = 6.0F * dpi
            ' The visible height excludes the top and bottom padding. For example, at dpi 1 a 200
            ' px panel shows 188 px. With 300 px of content and offset 0 there is nothing above,
            ' but since 0 < 300 - 188 - 0.5 = 111.5, only the bottom line is drawn.
            Dim visibleHeight = Math.Max(0.0F, panelRect.Height - (menuVisualPadY * 2.0F))
            If contentHeightPx <= visibleHeight + 0.5F Then Return

            ' A 0.5 px tolerance on each side stops rounding in the scroll offset from showing a
            ' line at either end of the scroll range.
            Dim canScrollUp = scrollOffsetPx > 0.5F
            Dim canScrollDown = scrollOffsetPx < contentHeightPx - visibleHeight - 0.5F
            If Not canScrollUp AndAlso Not canScrollDown Then Return

            Dim x0 = panelRect.Left + 12.0F * dpi
            Dim x1 = panelRect.Right - 12.0F * dpi
            ' Each line sits 1*dpi outside the content area, in the panel's vertical padding, so
            ' it does not cover the rows.
            Dim yTop = PixelSnap.SnapHalf(panelRect.Top + menuVisualPadY - 1.0F * dpi)
            Dim yBottom = PixelSnap.SnapHalf(panelRect.Bottom - menuVisualPadY + 1.0F * dpi)

            Using p As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeCap = SKStrokeCap.Round,
            .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
            .Color = menuTheme.Surface.BorderOuter.WithAlpha(48)
        }
                If canScrollUp Then
                    canvas.DrawLine(x0, yTop, x1, yTop, p)
                End If

                If canScrollDown Then
                    canvas.DrawLine(x0, yBottom, x1, yBottom, p)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Looks up one level's row list. Any missing piece, whether the state, the list of levels,
        ''' an out-of-range level or a null entry, gives a new empty list, so callers can loop
        ''' without null checks.
        ''' </summary>
        Private Shared Function ResolveRowsForLevel(m As DropDownMenuState,
                                                    level As Integer) As List(Of DRAVOLIODropDownMenuNode)
            If m Is Nothing Then Return New List(Of DRAVOLIODropDownMenuNode)()
            If m.LevelRows Is Nothing Then Return New List(Of DRAVOLIODropDownMenuNode)()
            If level < 0 OrElse level >= m.LevelRows.Count Then Return New List(Of DRAVOLIODropDownMenuNode)()

            Dim rows = m.LevelRows(level)
            If rows Is Nothing Then Return New List(Of DRAVOLIODropDownMenuNode)()

            Return rows
        End Function

        ''' <summary>
        ''' Draws the row label left-aligned. When the row's intent is Danger, the base text color
        ''' is blended toward the theme's danger color, and a stronger blend is used for more active
        ''' states.
        ''' </summary>
        Private Sub DrawRowText(canvas As SKCanvas,
                                ctx As DRAVOLIOThemeContext,
                                dpi As Single,
                                rowState As DRAVOLIOInteractionState,
                                menuEnabled As Boolean,
                                menuTheme As IMASMenuTheme,
                                row As DRAVOLIODropDownMenuNode,
                                bounds As SKRect)

            ' Rows with empty text draw no label, but their row height is still used, as in
            ' DrawPanels.
            If row Is Nothing OrElse String.IsNullOrEmpty(row.Text) OrElse
               canvas Is Nothing OrElse ctx Is Nothing OrElse menuTheme Is Nothing Then Return

            Dim color = _interactionResolver.ResolveTextColor(ctx, rowState, menuEnabled, menuTheme)


            ' If the danger color is fully transparent, the blend is skipped and the row keeps its
            ' normal text color.
            If row.Intent = DRAVOLIODropDownMenuItemIntent.Danger AndAlso
               ctx.Theme IsNot Nothing Then

                Dim danger = DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Danger
                If danger.Alpha > 0 Then
                    ' menuEnabled is False here when either the menu or the row is disabled. A
                    ' light 14% blend keeps a disabled danger row recognizable without making it
                    ' stand out.
                    If Not menuEnabled Then
                        color = ColorMath.Mix(color, danger, 0.14F)
                    Else
                        ' Blend weights by state: Selected 42%, Pressed 38%, Hovered 34%, and any
                        ' other state 24%.
                        Select Case rowState
                            Case DRAVOLIOInteractionState.Hovered
                                color = ColorMath.Mix(color, danger, 0.34F)
                            Case DRAVOLIOInteractionState.Selected
                                color = ColorMath.Mix(color, danger, 0.42F)
                            Case DRAVOLIOInteractionState.Pressed
                                color = ColorMath.Mix(color, danger, 0.38F)
                            Case Else
                                color = ColorMath.Mix(color, danger, 0.24F)
                        End Select
                    End If

                End If
            End If

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                row.Text,
                bounds,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                color,
                TypographyTextPrimitives.TextAlign.Left,
                False,
                Nothing,
                0.6F,
                CByte(18),
                CByte(0),
                0.75F,
                Nothing,
                Nothing)
        End Sub

        ''' <summary>
        ''' Draws a right-pointing chevron from two round-capped strokes in the reserved icon
        ''' column. Its color comes from the interaction resolver.
        ''' </summary>
        Private Sub DrawChevron(canvas As SKCanvas,
                                ctx As DRAVOLIOThemeContext,
                                dpi As Single,
                                rowState As DRAVOLIOInteractionState,
                                menuEnabled As Boolean,
                                menuTheme As IMASMenuTheme,
                                pr As SKRect,
                                rowTop As Single,
                                rowH As Single,
                                padX As Single)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse menuTheme Is Nothing Then Return

            ' The size never drops below 7 px, so the icon stays legible at low dpi. For example,
            ' at dpi 1 the size is 8.
            Dim size = Math.Max(7.0F, 8.0F * dpi)
            Dim strokeW = Math.Max(1.0F, 1.35F * dpi)

            ' The icon center is 11*dpi left of the inner right edge, which is the middle of the
            ' 22*dpi space reserved in DrawPanels.
            Dim cx = PixelSnap.SnapHalf(pr.Right - padX - 11.0F * dpi)
            Dim cy = PixelSnap.SnapHalf(rowTop + rowH * 0.5F)

            Dim color = _interactionResolver.ResolveChevronColor(ctx, rowState, menuEnabled, menuTheme)

            ' _icon is shared with DrawCheckMark, so every property the drawing depends on is set
            ' again here.
            _icon.StrokeWidth = strokeW
            _icon.Shader = Nothing
            _icon.Color = color

            ' At size 8 the points are (cx-2.8, cy-2.8), (cx+1.6, cy) and (cx-2.8, cy+2.8), which
            ' gives an arrow opening to the left and pointing right.
            Dim p0 = New SKPoint(cx - size * 0.35F, cy - size * 0.35F)
            Dim p1 = New SKPoint(cx + size * 0.2F, cy)
            Dim p2 = New SKPoint(cx - size * 0.35F, cy + size * 0.35F)

            canvas.DrawLine(p0, p1, _icon)
            canvas.DrawLine(p1, p2, _icon)
        End Sub

        ''' <summary>
        ''' Draws a check mark from two strokes at the same center as the chevron. It uses the row's
        ''' text color and a slightly thicker stroke.
        ''' </summary>
        Private Sub DrawCheckMark(canvas As SKCanvas,
                                  ctx As DRAVOLIOThemeContext,
                                  dpi As Single,
                                  rowState As DRAVOLIOInteractionState,
                                  menuEnabled As Boolean,
                                  menuTheme As IMASMenuTheme,
                                  pr As SKRect,
                                  rowTop As Single,
                                  rowH As Single,
                                  padX As Single)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse menuTheme Is Nothing Then Return

            Dim size = Math.Max(7.0F, 8.0F * dpi)
            Dim strokeW = Math.Max(1.0F, 1.45F * dpi)

            Dim cx = PixelSnap.SnapHalf(pr.Right - padX - 11.0F * dpi)
            Dim cy = PixelSnap.SnapHalf(rowTop + rowH * 0.5F)

            Dim color = _interactionResolver.ResolveTextColor(ctx, rowState, menuEnabled, menuTheme)

            _icon.StrokeWidth = strokeW
            _icon.Shader = Nothing
            _icon.Color = color

            ' At size 8 the short arm runs from (cx-3.36, cy+0.16) to (cx-0.96, cy+2.56), and the
            ' long arm rises to (cx+3.36, cy-2.72).
            Dim p0 = New SKPoint(cx - size * 0.42F, cy + size * 0.02F)
            Dim p1 = New SKPoint(cx - size * 0.12F, cy + size * 0.32F)
            Dim p2 = New SKPoint(cx + size * 0.42F, cy - size * 0.34F)

            canvas.DrawLine(p0, p1, _icon)
            canvas.DrawLine(p1, p2, _icon)
        End Sub

        ''' <summary>
        ''' Returns the index of the first row that is neither null nor a separator, or -1 if the
        ''' list has no such row.
        ''' </summary>
        Private Shared Function FindFirstNonSeparatorRow(rows As List(Of DRAVOLIODropDownMenuNode)) As Integer
            If rows Is Nothing OrElse rows.Count = 0 Then Return -1

            For i = 0 To rows.Count - 1
                Dim row = rows(i)
                If row Is Nothing Then Continue For
                If row.Kind = DRAVOLIODropDownMenuNodeKind.Separator Then Continue For
                Return i
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Returns the index of the last row that is neither null nor a separator, scanning
        ''' backward, or -1 if the list has no such row.
        ''' </summary>
        Private Shared Function FindLastNonSeparatorRow(rows As List(Of DRAVOLIODropDownMenuNode)) As Integer
            If rows Is Nothing OrElse rows.Count = 0 Then Return -1

            For i = rows.Count - 1 To 0 Step -1
                Dim row = rows(i)
                If row Is Nothing Then Continue For
                If row.Kind = DRAVOLIODropDownMenuNodeKind.Separator Then Continue For
                Return i
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Builds the overlay rectangle for a row across the full panel width. The first
        ''' interactive row reaches up to the panel top and the last one reaches down to the panel
        ''' bottom, so their overlays fill the padding and can follow the panel's corners.
        ''' </summary>
        Private Shared Function BuildMenuRowOverlayRect(panelRect As SKRect,
                                                rowTop As Single,
                                                rowBottom As Single,
                                                isFirst As Boolean,
                                                isLast As Boolean,
                                                dpi As Single,
                                                separatorHeight As Single) As SKRect
            dpi = PixelSnap.SafeDpi(dpi)

            ' A negative separator height is treated as 0, so the rectangle is never shrunk.
            Dim halfSep = Math.Max(0.0F, separatorHeight) * 0.5F

            Dim l = panelRect.Left
            Dim r = panelRect.Right

            ' When a row is both first and last, its overlay spans the whole panel height.
            Dim t = If(isFirst, panelRect.Top, rowTop - halfSep)
            Dim b = If(isLast, panelRect.Bottom, rowBottom + halfSep)

            ' Guarantees at least 1 px in each direction before snapping, so a collapsed panel or
            ' row never yields an inverted rectangle.
            If r <= l Then r = l + 1.0F
            If b <= t Then b = t + 1.0F

            Return PixelSnap.SnapRectHalf(New SKRect(l, t, r, b))
        End Function

    End Class

End Namespace
