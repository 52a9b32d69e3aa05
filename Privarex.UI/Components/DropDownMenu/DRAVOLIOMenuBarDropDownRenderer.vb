' Draws the open drop-down panels of a menu bar with SkiaSharp. Render checks its inputs and hands
' off to DrawPanels, which loops over each nesting level in the menu state. For each level it
' snaps the panel, paints a shadowed gradient surface, and clips to the rounded panel. It then
' walks that level's rows from top to bottom, applying the scroll offset, and draws separators,
' interaction overlays, a fading motion pulse, label and shortcut text, and a chevron or check
' glyph, followed by scroll-edge lines. The renderer owns a reused stroke paint and a shadow
' painter that Dispose releases, after which Render draws nothing. A second class turns the menu
' bar palette into interaction palettes, where fully transparent colors become empty layers.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports SkiaSharp

Namespace Components.DropDownMenu

    ''' <summary>
    ''' One instance can draw any number of menus, but it holds native SkiaSharp paints and so must
    ''' be disposed by its owner.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMenuBarDropDownRenderer
        Implements IDisposable

        ''' <summary>
        ''' Shared stroke paint for the chevron and check glyphs. Each glyph method resets width,
        ''' shader and color before drawing, so settings from an earlier glyph never carry over.
        ''' </summary>
        Private ReadOnly _icon As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Stroke,
        .StrokeCap = SKStrokeCap.Round,
        .StrokeJoin = SKStrokeJoin.Round
    }
        ''' <summary>
        ''' Owned by this renderer and released in Dispose.
        ''' </summary>
        Private ReadOnly _shadowPainter As New Rendering.DRAVOLIOShadowPainter()
        ''' <summary>
        ''' Supplies the hover, pressed or selected state of a row at a given level and index.
        ''' </summary>
        Private ReadOnly _interactionResolver As New DropDownMenuInteractionResolver()

        ''' <summary>
        ''' Resolved once when the type is first used and shared by every instance, and by the
        ''' Shared helpers below.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIODropDownMenuFloatContract))
        ''' <summary>
        ''' Declares the render layers this component paints. Render checks its pass against this
        ''' scope before drawing.
        ''' </summary>
        Private Shared ReadOnly _scope As DRAVOLIOContractRenderScope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIODropDownMenuFloatContract)(
            NameOf(DRAVOLIOMenuBarDropDownRenderer),
            _contract,
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.FloatingChrome,
            DRAVOLIORenderLayer.Shadow,
            DRAVOLIORenderLayer.Text,
            DRAVOLIORenderLayer.Hover,
            DRAVOLIORenderLayer.Pressed,
            DRAVOLIORenderLayer.Focus)

        ''' <summary>
        ''' Set by Dispose. Render checks it, so a disposed renderer silently draws nothing.
        ''' </summary>
        Private _disposed As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Repeated calls do nothing. Each resource sits in its own Try, so a failure disposing the
        ''' paint still lets the shadow painter be disposed, and cleanup exceptions go to the
        ''' silencer instead of escaping.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True

            Try
                _icon.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                _shadowPainter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
        End Sub

        ''' <summary>
        ''' Entry point for one frame. Null arguments or a disposed renderer end the call without
        ''' drawing or throwing.
        ''' </summary>
        Friend Sub Render(
        canvas As SKCanvas,
        ctx As DRAVOLIOThemeContext,
        dpi As Single,
        m As DropDownMenuState)

            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse m Is Nothing Then Exit Sub
            ' The layer check runs before the open test, so it applies even on frames where the
            ' menu is closed.
            _scope.RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.FloatingChrome, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text)

            ' Dpi is normalised once here. Every metric below is a logical size multiplied by it,
            ' so a bad value would distort all of them.
            dpi = PixelSnap.SafeDpi(dpi)
            If Not m.IsOpen Then Exit Sub

            DrawPanels(canvas, ctx, dpi, m)
        End Sub

        ''' <summary>
        ''' Each index of PanelRects is one nesting level. Rows, scroll offset and content height
        ''' are looked up at the same index, so these collections must stay aligned. At dpi 1.5 a
        ''' row is 42 px tall with 13.5 px horizontal and 9 px vertical padding.
        ''' </summary>
        Private Sub DrawPanels(
        canvas As SKCanvas,
        ctx As DRAVOLIOThemeContext,
        dpi As Single,
        m As DropDownMenuState)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse m Is Nothing Then Exit Sub
            If m.PanelRects Is Nothing OrElse m.PanelRects.Count = 0 Then Exit Sub

            Dim palette As DRAVOLIOMenuBarPaletteTheme = ResolvePalette(ctx)

            Dim itemPadX As Single = 9.0F * dpi
            Dim itemPadY As Single = 6.0F * dpi
            Dim itemH As Single = 28.0F * dpi
            Dim separatorH As Single = 1.0F * dpi
            Dim iconSpace As Single = 22.0F * dpi
            ' Computed once and reused to snap every level's panel rect.
            Dim panelRingMetrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)

            For level As Integer = 0 To m.PanelRects.Count - 1
                Dim pr As SKRect = m.PanelRects(level)
                ' The size test runs both before and after snapping, because snapping can shrink a
                ' barely valid rect below 1 px.
                If pr.IsEmpty OrElse pr.Width <= 1.0F OrElse pr.Height <= 1.0F Then Continue For
                pr = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(pr, panelRingMetrics)
                If pr.IsEmpty OrElse pr.Width <= 1.0F OrElse pr.Height <= 1.0F Then Continue For

                Dim radius As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, pr, dpi)
                radius = PixelSnap.SafeRadius(radius)

                ' The first and last non-separator rows let the top and bottom rows' overlays
                ' reach the panel edges, covering the vertical padding.
                Dim rows As List(Of DRAVOLIODropDownMenuNode) = ResolveRowsForLevel(m, level)
                Dim firstNonSepIdx As Integer = FindFirstNonSeparatorRow(rows)
                Dim lastNonSepIdx As Integer = FindLastNonSeparatorRow(rows)

                ' The surface and its shadow are painted before the clip is set, so the shadow
                ' outside the panel is not cut off.
                DrawPopupSurface(canvas, ctx, pr, radius, dpi, palette)

                ' Restore sits in Finally so the clip is always removed. Otherwise the next
                ' level's panel would be clipped to this one.
                canvas.Save()
                Try
                    ' All four corners use the surface radius, so rows and overlays follow the
                    ' same curve as the fill.
                    Using clip As New SKRoundRect()
                    clip.SetRectRadii(pr,
                    {
                        New SKPoint(radius, radius),
                        New SKPoint(radius, radius),
                        New SKPoint(radius, radius),
                        New SKPoint(radius, radius)
                    })
                    canvas.ClipRoundRect(clip, SKClipOperation.Intersect, antialias:=False)
                    End Using

                    ' y tracks each row's top in canvas coordinates, starting above the content
                    ' band by the scroll offset. For example, with the panel top at 100, padding 6
                    ' and offset 40, the first row starts at 66, above the visible area.
                    Dim scrollOffset As Single = m.GetScrollOffsetPx(level)
                    Dim contentTop As Single = pr.Top + itemPadY
                    Dim contentBottom As Single = pr.Bottom - itemPadY
                    Dim y As Single = contentTop - scrollOffset

                    For i As Integer = 0 To rows.Count - 1
                        Dim row = rows(i)
                        ' A null entry still takes a full row height, so the rows after it keep an
                        ' item's spacing.
                        If row Is Nothing Then
                            y += itemH
                            Continue For
                        End If

                        ' A separator takes only separatorH and is drawn only when it overlaps the
                        ' content band, but it always advances y.
                        If row.Kind = DRAVOLIODropDownMenuNodeKind.Separator Then
                            If y + separatorH >= contentTop AndAlso y <= contentBottom Then
                                DrawSeparator(canvas, pr, y, dpi, palette)
                            End If
                            y += separatorH
                            Continue For
                        End If

                        Dim hTop As Single = y
                        Dim hBot As Single = y + itemH
                        ' Rows wholly above the band are skipped but still advance y. Because y
                        ' only grows, the first row wholly below the band ends the loop.
                        If hBot < contentTop Then
                            y += itemH
                            Continue For
                        End If
                        If hTop > contentBottom Then Exit For

                        ' A disabled menu or a disabled row skips the interaction resolver
                        ' entirely.
                        Dim rowDisabled As Boolean = (Not m.Enabled) OrElse (Not row.Enabled)
                        Dim rowState As DRAVOLIOInteractionState = If(
                        rowDisabled,
                        DRAVOLIOInteractionState.Disabled,
                        _interactionResolver.ResolveRowState(m, level, i))

                        ' Inner rows extend by half a separator above and below, so the overlays
                        ' of adjacent rows meet with no gap. For example, a row from 40 to 68 with
                        ' a 1 px separator gives an overlay from 39.5 to 68.5 before snapping.
                        Dim rowRect As SKRect = BuildMenuRowOverlayRect(pr, hTop, hBot, i = firstNonSepIdx, i = lastNonSepIdx, dpi, separatorH)
                        DrawRowInteraction(canvas, rowRect, dpi, rowState, rowDisabled, palette)
                        ' The pulse radius is the panel radius capped at 36% of the overlay
                        ' height, with a floor of 4 logical px. For a 29 px overlay the cap is
                        ' about 10.4, so an 8 px panel radius is kept.
                        Dim pulseRadius As Single = Math.Max(4.0F * dpi, Math.Min(radius, rowRect.Height * 0.36F))
                        DrawContentMotionPulse(canvas, dpi, m, level, i, rowRect, pulseRadius, palette)

                        ' The right side reserves 22 logical px for a chevron or check mark and 72
                        ' for a non-blank shortcut. On a panel spanning 0 to 240 at dpi 1, a
                        ' submenu row with a shortcut gets text from 9 to 137 and the shortcut
                        ' from 137 to 209. The shortcut's left edge is clamped so it never starts
                        ' before the text does.
                        Dim trailingReserve As Single = If(row.Kind = DRAVOLIODropDownMenuNodeKind.SubMenu OrElse row.IsChecked, iconSpace, 0.0F)
                        Dim shortcutReserve As Single = If(String.IsNullOrWhiteSpace(row.ShortcutText), 0.0F, 72.0F * dpi)
                        Dim textRect As SKRect = PixelSnap.SnapRectHalf(
                        New SKRect(pr.Left + itemPadX, hTop, pr.Right - itemPadX - trailingReserve - shortcutReserve, hBot))
                        Dim shortcutRect As SKRect = PixelSnap.SnapRectHalf(
                        New SKRect(Math.Max(pr.Left + itemPadX, pr.Right - itemPadX - trailingReserve - shortcutReserve), hTop, pr.Right - itemPadX - trailingReserve, hBot))

                        DrawRowText(canvas, ctx, dpi, rowState, Not rowDisabled, palette, row, textRect)
                        DrawShortcutText(canvas, ctx, dpi, rowState, Not rowDisabled, palette, row.ShortcutText, shortcutRect)

                        ' A submenu row shows only the chevron, even if it is also checked.
                        If row.Kind = DRAVOLIODropDownMenuNodeKind.SubMenu Then
                            DrawChevron(canvas, dpi, rowState, Not rowDisabled, palette, pr, hTop, itemH, itemPadX)
                        ElseIf row.IsChecked Then
                            DrawCheckMark(canvas, dpi, rowState, Not rowDisabled, palette, pr, hTop, itemH, itemPadX)
                        End If

                        y += itemH
                    Next

                    ' Scroll indicators are drawn last, inside the clip, so they sit above the
                    ' rows.
                    DrawScrollEdgeIndicators(canvas, pr, dpi, palette, scrollOffset, ResolveContentHeightForLevel(m, level))
                Finally
                    canvas.Restore()
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Paints in a fixed order: layered shadow, then a three-stop vertical gradient fill, then
        ''' an optional border. Each later step covers the one before.
        ''' </summary>
        Private Sub DrawPopupSurface(
        canvas As SKCanvas,
        ctx As DRAVOLIOThemeContext,
        panelRect As SKRect,
        radius As Single,
        dpi As Single,
        palette As DRAVOLIOMenuBarPaletteTheme)

            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            If panelRect.IsEmpty OrElse panelRect.Width <= 1.0F OrElse panelRect.Height <= 1.0F Then Exit Sub

            Dim shadowPainter As Rendering.DRAVOLIOShadowPainter = _shadowPainter
            shadowPainter.DrawLayeredShadow(canvas, panelRect, _contract, dpi, ctx.SurfaceTheme)

            Using fillShader = SKShader.CreateLinearGradient(
            New SKPoint(panelRect.Left, panelRect.Top),
            New SKPoint(panelRect.Left, panelRect.Bottom),
            {palette.PopupTop, palette.PopupMid, palette.PopupBottom},
            {0.0F, 0.5F, 1.0F},
            SKShaderTileMode.Clamp)

                Using fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = fillShader
            }
                    canvas.DrawRoundRect(panelRect, radius, radius, fillPaint)
                End Using
            End Using

            ' A fully transparent border is skipped. The border rect is inset by half a
            ' pixel-width so a 1 px stroke lies entirely inside the fill. The radius shrinks by
            ' the same amount so the corners stay concentric.
            If palette.PopupBorder.Alpha > 0 Then
                Using borderPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                .Color = palette.PopupBorder
            }
                    Dim borderRect As SKRect = panelRect
                    borderRect.Inflate(-0.5F * dpi, -0.5F * dpi)
                    canvas.DrawRoundRect(borderRect, Math.Max(0.0F, radius - 0.5F * dpi), Math.Max(0.0F, radius - 0.5F * dpi), borderPaint)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Converts a row's state into an overlay spec using the drop-down row palette, then draws
        ''' it through the shared interaction ring.
        ''' </summary>
        Private Shared Sub DrawRowInteraction(
        canvas As SKCanvas,
        rect As SKRect,
        dpi As Single,
        rowState As DRAVOLIOInteractionState,
        rowDisabled As Boolean,
        palette As DRAVOLIOMenuBarPaletteTheme)

            If canvas Is Nothing OrElse rect.IsEmpty OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Exit Sub
            ' Disabled rows and rows in the None (idle) state get no overlay.
            If rowDisabled OrElse rowState = DRAVOLIOInteractionState.None Then Exit Sub

            ' The palette is rebuilt on every row drawn, from the current menu palette.
            Dim palettePalette As IMASInteractionTheme = DRAVOLIOMenuBarInteractionPaletteFactory.CreateDropDownRowPalette(palette)
            Dim rowInteractionSpec As DRAVOLIOVisualInteractionOverlaySpec = DRAVOLIOInteractionResolver.BuildWithPalette(
                _contract,
                rowState,
                palettePalette,
                DRAVOLIOVisualInteractionIntent.Normal)

            DRAVOLIOSurfaceInteractionRing.DrawOverlay(
                canvas,
                rect,
                _contract,
                rowInteractionSpec,
                dpi,
                4.0F,
                1.0F,
                -1.0F,
                -1.0F)
        End Sub

        ''' <summary>
        ''' Highlights only the row whose level and index match the state's content motion. Its fill
        ''' is the text color at an alpha that fades linearly from 42 at progress 0 to nothing at
        ''' progress 1, so progress 0.5 gives an alpha of 21. The body is inset 2 logical px at the
        ''' sides and 1 at the top and bottom.
        ''' </summary>
        Private Shared Sub DrawContentMotionPulse(
        canvas As SKCanvas,
        dpi As Single,
        m As DropDownMenuState,
        level As Integer,
        rowIndex As Integer,
        r As SKRect,
        radius As Single,
        palette As DRAVOLIOMenuBarPaletteTheme)

            If canvas Is Nothing OrElse m Is Nothing Then Exit Sub
            If Not m.HasContentMotion OrElse m.ContentMotionLevel <> level OrElse m.ContentMotionRowIndex <> rowIndex Then Exit Sub
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

            ' Progress is clamped to 0 through 1 first, so out-of-range values cannot produce a
            ' negative or oversized alpha.
            Dim p As Single = Math.Max(0.0F, Math.Min(1.0F, m.ContentMotionProgress))
            If p >= 1.0F Then Exit Sub
            Dim alpha As Byte = CType(Math.Max(0, Math.Min(255, CInt(42.0R * (1.0F - p)))), Byte)
            If alpha <= 0 Then Exit Sub

            Dim body As SKRect = PixelSnap.SnapRectHalf(
            New SKRect(
                r.Left + 2.0F * dpi,
                r.Top + 1.0F * dpi,
                r.Right - 2.0F * dpi,
                r.Bottom - 1.0F * dpi))
            If body.Width <= 1.0F OrElse body.Height <= 1.0F Then Exit Sub

            Dim pulseColor As SKColor = palette.PopupText.WithAlpha(alpha)
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = pulseColor,
                .BlendMode = SKBlendMode.SrcOver
            }
                canvas.DrawRoundRect(body, radius, radius, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Draws a horizontal line inset 10 logical px on each side. Antialiasing is off, and the
        ''' line is snapped to a half pixel so a 1 px stroke lands on a single pixel row.
        ''' </summary>
        Private Shared Sub DrawSeparator(
        canvas As SKCanvas,
        panelRect As SKRect,
        y As Single,
        dpi As Single,
        palette As DRAVOLIOMenuBarPaletteTheme)

            If canvas Is Nothing Then Exit Sub
            If palette.PopupSeparator.Alpha <= 0 Then Exit Sub

            Dim sepX0 As Single = panelRect.Left + 10.0F * dpi
            Dim sepX1 As Single = panelRect.Right - 10.0F * dpi
            ' Centers the line in the 1-logical-px separator band that starts at y.
            Dim sepY As Single = PixelSnap.SnapHalf(y + 1.0F * dpi * 0.5F)

            Using paint As New SKPaint() With {
                .IsAntialias = False,
                .IsDither = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                .Color = palette.PopupSeparator
            }
                canvas.DrawLine(sepX0, sepY, sepX1, sepY, paint)
            End Using
        End Sub

        ''' <summary>
        ''' The chevron's center sits 11 logical px inside the padded right edge and midway down the
        ''' row. Two strokes meet at a point right of center to form a right-pointing arrow. The
        ''' glyph size never drops below 7 px.
        ''' </summary>
        Private Sub DrawChevron(
        canvas As SKCanvas,
        dpi As Single,
        rowState As DRAVOLIOInteractionState,
        menuEnabled As Boolean,
        palette As DRAVOLIOMenuBarPaletteTheme,
        pr As SKRect,
        rowTop As Single,
        rowH As Single,
        padX As Single)

            If canvas Is Nothing Then Exit Sub
            Dim size As Single = Math.Max(7.0F, 8.0F * dpi)
            Dim stroke As Single = Math.Max(1.0F, 1.35F * dpi)
            Dim cx As Single = PixelSnap.SnapHalf(pr.Right - padX - 11.0F * dpi)
            Dim cy As Single = PixelSnap.SnapHalf(rowTop + rowH * 0.5F)

            Dim glyphColor As SKColor = ResolveGlyphTextColor(palette, rowState, menuEnabled)

            _icon.StrokeWidth = stroke
            _icon.Shader = Nothing
            _icon.Color = glyphColor

            canvas.DrawLine(New SKPoint(cx - size * 0.35F, cy - size * 0.35F), New SKPoint(cx + size * 0.2F, cy), _icon)
            canvas.DrawLine(New SKPoint(cx + size * 0.2F, cy), New SKPoint(cx - size * 0.35F, cy + size * 0.35F), _icon)
        End Sub

        ''' <summary>
        ''' Uses the same center as the chevron, so both glyphs fill the same reserved slot. A short
        ''' down-stroke meets a longer up-stroke to form the tick.
        ''' </summary>
        Private Sub DrawCheckMark(
        canvas As SKCanvas,
        dpi As Single,
        rowState As DRAVOLIOInteractionState,
        menuEnabled As Boolean,
        palette As DRAVOLIOMenuBarPaletteTheme,
        pr As SKRect,
        rowTop As Single,
        rowH As Single,
        padX As Single)

            If canvas Is Nothing Then Exit Sub
            Dim size As Single = Math.Max(7.0F, 8.0F * dpi)
            Dim stroke As Single = Math.Max(1.0F, 1.45F * dpi)
            Dim cx As Single = PixelSnap.SnapHalf(pr.Right - padX - 11.0F * dpi)
            Dim cy As Single = PixelSnap.SnapHalf(rowTop + rowH * 0.5F)
            Dim glyphColor As SKColor = ResolveGlyphTextColor(palette, rowState, menuEnabled)

            _icon.StrokeWidth = stroke
            _icon.Shader = Nothing
            _icon.Color = glyphColor

            canvas.DrawLine(New SKPoint(cx - size * 0.42F, cy + size * 0.02F), New SKPoint(cx - size * 0.12F, cy + size * 0.32F), _icon)
            canvas.DrawLine(New SKPoint(cx - size * 0.12F, cy + size * 0.32F), New SKPoint(cx + size * 0.42F, cy - size * 0.34F), _icon)
        End Sub

        ''' <summary>
        ''' Draws the label as a single left-aligned line in the body style. The color comes from
        ''' ResolveRowTextColor, so it reflects the row's state and intent.
        ''' </summary>
        Private Shared Sub DrawRowText(
        canvas As SKCanvas,
        ctx As DRAVOLIOThemeContext,
        dpi As Single,
        rowState As DRAVOLIOInteractionState,
        menuEnabled As Boolean,
        palette As DRAVOLIOMenuBarPaletteTheme,
        row As DRAVOLIODropDownMenuNode,
        bounds As SKRect)

            If row Is Nothing OrElse String.IsNullOrEmpty(row.Text) OrElse canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub

            Dim textColor As SKColor = ResolveRowTextColor(ctx, palette, rowState, menuEnabled, row.Intent)
            TypographyTextPrimitives.DrawSingleLineText(
                canvas, ctx, row.Text, bounds, dpi,
                DRAVOLIOTextStyle.Body,
                textColor,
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
        ''' Draws the shortcut right-aligned in the glyph color. It is skipped when its bounds are 4
        ''' px or less in either direction, for example when a narrow panel squeezes out the
        ''' reserved space.
        ''' </summary>
        Private Shared Sub DrawShortcutText(
        canvas As SKCanvas,
        ctx As DRAVOLIOThemeContext,
        dpi As Single,
        rowState As DRAVOLIOInteractionState,
        menuEnabled As Boolean,
        palette As DRAVOLIOMenuBarPaletteTheme,
        text As String,
        bounds As SKRect)

            If String.IsNullOrWhiteSpace(text) OrElse canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            If bounds.Width <= 4.0F OrElse bounds.Height <= 4.0F Then Exit Sub

            Dim textColor As SKColor = ResolveGlyphTextColor(palette, rowState, menuEnabled)
            TypographyTextPrimitives.DrawSingleLineText(
                canvas, ctx, text, bounds, dpi,
                DRAVOLIOTextStyle.Body,
                textColor,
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
        ''' Starts from normal or muted text depending on whether the row is enabled. Enabled rows
        ''' that are hovered, pressed or selected switch to active text. A danger intent then mixes
        ''' in the theme's danger color with weight 0.28 when enabled, or 0.14 when disabled, unless
        ''' that color is fully transparent.
        ''' </summary>
        Private Shared Function ResolveRowTextColor(
        ctx As DRAVOLIOThemeContext,
        palette As DRAVOLIOMenuBarPaletteTheme,
        rowState As DRAVOLIOInteractionState,
        menuEnabled As Boolean,
        intent As DRAVOLIODropDownMenuItemIntent) As SKColor

            Dim textColor As SKColor = If(menuEnabled, palette.PopupText, palette.PopupMutedText)

            If menuEnabled AndAlso (rowState = DRAVOLIOInteractionState.Hovered OrElse rowState = DRAVOLIOInteractionState.Pressed OrElse rowState = DRAVOLIOInteractionState.Selected) Then
                textColor = palette.ItemActiveText
            End If

            If intent = DRAVOLIODropDownMenuItemIntent.Danger AndAlso ctx IsNot Nothing AndAlso ctx.Theme IsNot Nothing Then
                Dim dangerColor As SKColor = DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Danger
                If dangerColor.Alpha > 0 Then
                    textColor = If(menuEnabled,
                    ColorMath.Mix(textColor, dangerColor, 0.28F),
                    ColorMath.Mix(textColor, dangerColor, 0.14F))
                End If
            End If

            Return textColor
        End Function

        ''' <summary>
        ''' Unlike label text, idle glyphs and shortcuts use muted text even when enabled. Only the
        ''' active states switch to active text.
        ''' </summary>
        Private Shared Function ResolveGlyphTextColor(
        palette As DRAVOLIOMenuBarPaletteTheme,
        rowState As DRAVOLIOInteractionState,
        menuEnabled As Boolean) As SKColor

            If Not menuEnabled Then
                Return palette.PopupMutedText
            End If

            Select Case rowState
                Case DRAVOLIOInteractionState.Hovered,
                 DRAVOLIOInteractionState.Pressed,
                 DRAVOLIOInteractionState.Selected
                    Return palette.ItemActiveText
                Case Else
                    Return palette.PopupMutedText
            End Select
        End Function

        ''' <summary>
        ''' The viewport is the panel height minus the same 6 logical px padding DrawPanels uses, so
        ''' the two values must change together. For a 300 px panel at dpi 1 with 400 px of content,
        ''' the viewport is 288. At offset 0 only the bottom line shows, and at offset 112 only the
        ''' top line shows.
        ''' </summary>
        Private Shared Sub DrawScrollEdgeIndicators(
        canvas As SKCanvas,
        panelRect As SKRect,
        dpi As Single,
        palette As DRAVOLIOMenuBarPaletteTheme,
        scrollOffsetPx As Single,
        contentHeightPx As Single)

            If canvas Is Nothing Then Exit Sub
            If panelRect.IsEmpty OrElse panelRect.Width <= 1.0F OrElse panelRect.Height <= 1.0F Then Exit Sub
            If palette.PopupSeparator.Alpha <= 0 Then Exit Sub

            ' Normalised again so the helper gives consistent metrics on its own.
            dpi = PixelSnap.SafeDpi(dpi)
            Dim itemPadY As Single = 6.0F * dpi
            Dim viewportHeight As Single = Math.Max(0.0F, panelRect.Height - itemPadY * 2.0F)
            If contentHeightPx <= viewportHeight + 0.5F Then Exit Sub

            Dim hasTopOverflow As Boolean = scrollOffsetPx > 0.5F
            Dim hasBottomOverflow As Boolean = scrollOffsetPx < (contentHeightPx - viewportHeight - 0.5F)
            If Not hasTopOverflow AndAlso Not hasBottomOverflow Then Exit Sub

            Dim indicatorInsetX As Single = 12.0F * dpi
            Dim indicatorX0 As Single = panelRect.Left + indicatorInsetX
            Dim indicatorX1 As Single = panelRect.Right - indicatorInsetX
            ' Both lines sit 1 logical px outside the content band, inside the padding, so they do
            ' not cover the rows.
            Dim indicatorTopY As Single = PixelSnap.SnapHalf(panelRect.Top + itemPadY - 1.0F * dpi)
            Dim indicatorBottomY As Single = PixelSnap.SnapHalf(panelRect.Bottom - itemPadY + 1.0F * dpi)

            Using paint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeCap = SKStrokeCap.Round,
            .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
            .Color = palette.PopupSeparator
        }
                If hasTopOverflow Then
                    canvas.DrawLine(indicatorX0, indicatorTopY, indicatorX1, indicatorTopY, paint)
                End If

                If hasBottomOverflow Then
                    canvas.DrawLine(indicatorX0, indicatorBottomY, indicatorX1, indicatorBottomY, paint)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Returns 0 for missing or out-of-range levels. A content height of 0 never exceeds the
        ''' viewport, so no scroll indicators are drawn for that level.
        ''' </summary>
        Private Shared Function ResolveContentHeightForLevel(m As DropDownMenuState, level As Integer) As Single
            If m Is Nothing OrElse m.LevelContentHeightsPx Is Nothing Then Return 0.0F
            If level < 0 OrElse level >= m.LevelContentHeightsPx.Count Then Return 0.0F
            Return Math.Max(0.0F, m.LevelContentHeightsPx(level))
        End Function

        ''' <summary>
        ''' Returns an empty list for any missing or out-of-range level, so callers can loop without
        ''' null checks.
        ''' </summary>
        Private Shared Function ResolveRowsForLevel(m As DropDownMenuState, level As Integer) As List(Of DRAVOLIODropDownMenuNode)
            If m Is Nothing Then Return New List(Of DRAVOLIODropDownMenuNode)()
            If m.LevelRows Is Nothing Then Return New List(Of DRAVOLIODropDownMenuNode)()
            If level < 0 OrElse level >= m.LevelRows.Count Then Return New List(Of DRAVOLIODropDownMenuNode)()

            Dim rows As List(Of DRAVOLIODropDownMenuNode) = m.LevelRows(level)
            If rows Is Nothing Then Return New List(Of DRAVOLIODropDownMenuNode)()

            Return rows
        End Function

        ''' <summary>
        ''' Uses the theme's own menu bar palette when one exists. Otherwise it builds one from the
        ''' surface, text and brand themes, with white, primary text, gray and DodgerBlue as the
        ''' defaults for any theme part that is absent.
        ''' </summary>
        Private Shared Function ResolvePalette(ctx As DRAVOLIOThemeContext) As DRAVOLIOMenuBarPaletteTheme
            If ctx IsNot Nothing AndAlso ctx.MenuTheme IsNot Nothing Then
                Return ctx.MenuTheme.MenuBar
            End If

            Dim bg As SKColor = SKColors.White
            Dim textColor As SKColor = Values.Color.Text.Primary
            Dim mutedText As SKColor = SKColors.Gray
            Dim accent As SKColor = SKColors.DodgerBlue

            If ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing Then
                bg = ctx.SurfaceTheme.SurfaceTop
            End If
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                textColor = ctx.TextColorTheme.PrimaryText
                mutedText = ctx.TextColorTheme.MutedText
            End If
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                accent = ctx.BrandTheme.BrandPrimary
            End If

            Return New DRAVOLIOMenuBarPaletteTheme(
                bg,
                bg,
                bg,
                accent.WithAlpha(64),
                accent.WithAlpha(64),
                textColor,
                mutedText,
                accent,
                mutedText.WithAlpha(112),
                accent.WithAlpha(28),
                accent.WithAlpha(44),
                accent.WithAlpha(36),
                accent,
                accent.WithAlpha(36),
                accent.WithAlpha(170),
                bg,
                bg,
                bg,
                accent.WithAlpha(64),
                accent.WithAlpha(64),
                textColor,
                mutedText,
                accent.WithAlpha(28),
                accent.WithAlpha(36))
        End Function

        ''' <summary>
        ''' Null entries and separators are skipped. It returns -1 when there is no such row, and -1
        ''' never matches a row index, so no overlay gets an edge extension.
        ''' </summary>
        Private Shared Function FindFirstNonSeparatorRow(rows As List(Of DRAVOLIODropDownMenuNode)) As Integer
            If rows Is Nothing OrElse rows.Count = 0 Then Return -1
            For i As Integer = 0 To rows.Count - 1
                Dim row = rows(i)
                If row IsNot Nothing AndAlso row.Kind <> DRAVOLIODropDownMenuNodeKind.Separator Then
                    Return i
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Mirror of FindFirstNonSeparatorRow, scanning from the end, with the same -1 result when
        ''' no row qualifies.
        ''' </summary>
        Private Shared Function FindLastNonSeparatorRow(rows As List(Of DRAVOLIODropDownMenuNode)) As Integer
            If rows Is Nothing OrElse rows.Count = 0 Then Return -1
            For i As Integer = rows.Count - 1 To 0 Step -1
                Dim row = rows(i)
                If row IsNot Nothing AndAlso row.Kind <> DRAVOLIODropDownMenuNodeKind.Separator Then
                    Return i
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Spans the full panel width, and its top or bottom snaps to the panel edge for the first
        ''' or last row. A zero or inverted size is widened to 1 px before snapping.
        ''' </summary>
        Private Shared Function BuildMenuRowOverlayRect(
        panelRect As SKRect,
        rowTop As Single,
        rowBottom As Single,
        isFirst As Boolean,
        isLast As Boolean,
        dpi As Single,
        separatorHeight As Single) As SKRect

            dpi = PixelSnap.SafeDpi(dpi)
            Dim separatorHalf As Single = Math.Max(0.0F, separatorHeight) * 0.5F
            Dim left As Single = panelRect.Left
            Dim right As Single = panelRect.Right
            Dim top As Single = If(isFirst, panelRect.Top, rowTop - separatorHalf)
            Dim bottom As Single = If(isLast, panelRect.Bottom, rowBottom + separatorHalf)

            If right <= left Then right = left + 1.0F
            If bottom <= top Then bottom = top + 1.0F
            Return PixelSnap.SnapRectHalf(New SKRect(left, top, right, bottom))
        End Function

    End Class

    ''' <summary>
    ''' Holds only Shared functions, and the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMenuBarInteractionPaletteFactory

        Private Sub New()
        End Sub

        ''' <summary>
        ''' While the item's popup is open, the selected slot uses the popup-open fill instead of
        ''' the plain selected fill. The focus state has a transparent fill and only a ring.
        ''' </summary>
        Friend Shared Function CreateBarItemPalette(
    palette As DRAVOLIOMenuBarPaletteTheme,
    popupOpen As Boolean) As IMASInteractionTheme

            Dim selectedFill As SKColor = If(popupOpen, palette.ItemPopupOpenFill, palette.ItemSelectedFill)

            Return New DRAVOLIOInteractionPaletteTheme(
        State(palette.ItemHoverFill),
        State(palette.ItemPressedFill),
        State(selectedFill),
        State(SKColors.Transparent, palette.FocusRing),
        DRAVOLIOInteractionThemeLayer.None)
        End Function

        ''' <summary>
        ''' Drop-down rows use the popup hover and selected fills but share the pressed fill with
        ''' bar items.
        ''' </summary>
        Friend Shared Function CreateDropDownRowPalette(palette As DRAVOLIOMenuBarPaletteTheme) As IMASInteractionTheme
            Return New DRAVOLIOInteractionPaletteTheme(
            State(palette.PopupHoverFill),
            State(palette.ItemPressedFill),
            State(palette.PopupSelectedFill),
            State(SKColors.Transparent, palette.FocusRing),
            DRAVOLIOInteractionThemeLayer.None)
        End Function

        ''' <summary>
        ''' SKColor is a structure, so an omitted ring is a default color with alpha 0, and Layer
        ''' turns it into an empty layer.
        ''' </summary>
        Private Shared Function State(
        fill As SKColor,
        Optional ring As SKColor = Nothing) As DRAVOLIOInteractionThemeState

            Return New DRAVOLIOInteractionThemeState(
            Layer(fill),
            Layer(ring))
        End Function

        ''' <summary>
        ''' Any color with alpha 0 maps to the shared None layer, whatever its RGB values. Any other
        ''' color becomes an enabled layer of that color.
        ''' </summary>
        Private Shared Function Layer(color As SKColor) As DRAVOLIOInteractionThemeLayer
            If color.Alpha = 0 Then Return DRAVOLIOInteractionThemeLayer.None
            Return New DRAVOLIOInteractionThemeLayer(True, color)
        End Function

    End Class

End Namespace
