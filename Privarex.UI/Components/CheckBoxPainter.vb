' Paints one checkbox frame onto a SkiaSharp canvas from state flags that the owning control
' passes in on each call. Draw is the only entry point. It derives the box and label rectangles
' from CheckBoxLayoutHelper and then paints in a fixed order: the acrylic box surface, the
' checked-value fill and ring, the interaction overlay, the check glyph and finally the label.
' Later steps paint over earlier ones, so the glyph and the label are never covered by the hover,
' press or focus overlay. The painter owns two SKPaint objects and two helper painters, and it
' releases them all in Dispose.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Rendering
Imports Privarex.UI.Values
Imports Privarex.UI.Values.TypographyTextPrimitives
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports SkiaSharp

Namespace Components

    ''' <summary>
    ''' Holds no control state. Every visual decision comes from the arguments to Draw, so one
    ''' instance can repaint any number of frames for its owner.
    ''' </summary>
    Friend NotInheritable Class CheckBoxPainter
        Implements IDisposable

        ''' <summary>
        ''' Set on the first Dispose call. After that, Draw returns without painting and further
        ''' Dispose calls do nothing.
        ''' </summary>
        Private _disposed As Boolean
        Private ReadOnly _surface As New DRAVOLIOVisualPrimitivesPainter()
        Private ReadOnly _shadow As New DRAVOLIOShadowPainter()
        ''' <summary>
        ''' Reused stroke paint for the check mark. DrawCheckGlyph reassigns its Color and
        ''' StrokeWidth before every use, so no earlier frame's values leak into a new one.
        ''' </summary>
        Private ReadOnly _glyph As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeCap = SKStrokeCap.Round, .StrokeJoin = SKStrokeJoin.Round}
        ''' <summary>
        ''' Reused fill paint for the checked-value base. Its Color is reassigned on each
        ''' DrawValueBase call.
        ''' </summary>
        Private ReadOnly _fill As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}

        ''' <summary>
        ''' Each resource is released in its own Try block, so a failure while disposing one still
        ''' lets the remaining ones be disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try : _surface.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
            Try : _shadow.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
            Try : _glyph.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
            Try : _fill.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
        End Sub

        Friend Sub Draw(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            boundsPx As SKRect,
            text As String,
            dpi As Single,
            isHover As Boolean,
            isPressed As Boolean,
            hasFocus As Boolean,
            isEnabled As Boolean,
            isChecked As Boolean,
            contract As DRAVOLIOResolvedComponentContract)

            ' A missing canvas or theme context skips the frame silently. A missing contract is
            ' treated as a caller error and throws.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            ' Registers the render layers this painter may touch with the architecture runtime
            ' before any drawing happens. The returned scope is not kept.
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOCheckBox)("CheckBoxPainter", contract, DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed, DRAVOLIORenderLayer.Focus).RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed, DRAVOLIORenderLayer.Focus)
            dpi = PixelSnap.SafeDpi(dpi)

            Dim layout = CheckBoxLayoutHelper.BuildLayout(ctx, boundsPx, text)
            ' The layout helper can produce a degenerate box even when the bounds are large
            ' enough, for example when the label takes the room. In that case nothing at all is
            ' drawn, label included.
            If layout.BoxRect.Width <= 1.0F OrElse layout.BoxRect.Height <= 1.0F Then Return

            Dim theme = ctx.Theme
            Dim cbTheme = ctx.CheckBoxTheme
            ' Without both the text and selection parts of the checkbox theme, the whole frame is
            ' skipped, including the surface.
            If theme Is Nothing OrElse cbTheme Is Nothing OrElse cbTheme.Text Is Nothing OrElse cbTheme.Selection Is Nothing Then Return
            Dim foundation = DRAVOLIOAppThemeContracts.Foundation(theme)
            Dim surfaceTheme = foundation.Surface

            _surface.DrawAcrylicSurface(canvas, ctx, layout.BoxRect, dpi, contract)

            If isChecked Then
                ' The checked tint sits between the surface and the interaction overlay, so hover
                ' and press feedback stays visible over a checked box.
                DrawValueBase(canvas, layout.BoxRect, contract, dpi, cbTheme, isEnabled)
            End If

            ' A single state is chosen by priority for the overlay. The checked look does not
            ' depend on it, because isChecked separately drives the value base and the glyph.
            Dim visualState = ResolveCheckBoxDRAVOLIOInteractionState(isEnabled, isHover, isPressed, hasFocus, isChecked)
            Dim overlaySpec = DRAVOLIOInteractionResolver.Build(contract, visualState, theme, DRAVOLIOVisualInteractionIntent.Normal)
            ' The overlay is drawn only when the resolved spec asks for a fill or a ring. When
            ' neither is wanted, the state adds nothing on top of the surface.
            If overlaySpec.FillEnabled OrElse overlaySpec.RingEnabled Then
                DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, layout.BoxRect, contract, overlaySpec, dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            End If

            If isChecked Then
                ' Drawn after the overlay so a press or hover fill cannot tint the check mark.
                DrawCheckGlyph(canvas, layout.BoxRect, dpi, cbTheme, isEnabled)
            End If

            DrawLabel(canvas, ctx, layout.TextRect, dpi, text, cbTheme, isEnabled)
        End Sub

        ''' <summary>
        ''' Paints the checked state underneath the glyph. It fills a rounded rectangle inset from
        ''' the box with a light accent colour, then draws a closed ring around the box in a
        ''' lightened selection ring colour.
        ''' </summary>
        Private Sub DrawValueBase(
            canvas As SKCanvas,
            boxRect As SKRect,
            contract As DRAVOLIOResolvedComponentContract,
            dpi As Single,
            cbTheme As IMASCheckBoxTheme,
            isEnabled As Boolean)

            If canvas Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If cbTheme Is Nothing OrElse cbTheme.Selection Is Nothing Then Return
            If boxRect.Width <= 1.0F OrElse boxRect.Height <= 1.0F Then Return

            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOCheckBox)("CheckBoxPainter", contract, DRAVOLIORenderLayer.Surface).RequireAnyLayer(DRAVOLIORenderLayer.Surface)
            ' The accent is the theme's selection fill blended with white by the factor 0.16. That
            ' lightened colour is then used at low alpha.
            Dim accent = ColorMath.Mix(cbTheme.Selection.FillBase, SKColors.White, 0.16F)
            Dim fillAlpha As Byte = 54
            ' Disabled boxes get a fainter fill. 54 minus 20 gives 34, which the Math.Max call
            ' raises to its floor of 40.
            If Not isEnabled Then fillAlpha = CByte(Math.Max(40, CInt(fillAlpha) - 20))

            Dim baseInset = 1.25F * dpi
            ' The inset grows with dpi: 1.25 px at dpi 1 and 2.5 px at dpi 2. The rectangle is
            ' then snapped through PixelSnap.SnapRectHalf.
            Dim lvl1Rect = PixelSnap.SnapRectHalf(PixelSnap.InsetAll(boxRect, baseInset))
            If lvl1Rect.Width <= 1.0F OrElse lvl1Rect.Height <= 1.0F Then Return

            ' The corner radius is derived from the surface's own radius and the same inset, so
            ' the inner fill's corners follow the outer shape.
            Dim r = CornerRadii.ResolveInsetRadiusPx(DRAVOLIORadiusResolver.ResolveSurfacePx(contract, boxRect, dpi), baseInset)

            _fill.Color = accent.WithAlpha(fillAlpha)
            canvas.DrawRoundRect(lvl1Rect, r, r, _fill)

            Dim ring = ColorMath.Mix(cbTheme.Selection.RingBase, SKColors.White, 0.08F)
            ' A hand-built spec that enables only the ring, with its alpha fixed at 92 and an
            ' extra ring inset of one pixel per dpi unit. This keeps the ring independent of the
            ' interaction resolver's output.
            Dim overlaySpec = New DRAVOLIOVisualInteractionOverlaySpec() With {.FillEnabled = False, .RingEnabled = True, .Fill = SKColors.Transparent, .Ring = ring.WithAlpha(CByte(92)), .FillBlendMode = SKBlendMode.SrcOver, .ExtraFillInsetPx = 0.0F, .ExtraRingInsetPx = 1.0F * dpi, .Shape = DRAVOLIOVisualInteractionOverlayShape.Closed}
            DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, boxRect, contract, overlaySpec, dpi, 0.0F, 0.0F, 1.0F, 1.0F)
        End Sub

        Private Sub DrawCheckGlyph(
            canvas As SKCanvas,
            boxRect As SKRect,
            dpi As Single,
            cbTheme As IMASCheckBoxTheme,
            isEnabled As Boolean)

            If canvas Is Nothing OrElse cbTheme Is Nothing OrElse cbTheme.Selection Is Nothing Then Return
            If boxRect.Width <= 1.0F OrElse boxRect.Height <= 1.0F Then Return

            Dim glyphColor = cbTheme.Selection.GlyphColor
            ' When disabled, the glyph keeps its theme colour but its alpha is replaced with 120.
            If Not isEnabled Then glyphColor = glyphColor.WithAlpha(CByte(120))

            _glyph.Color = glyphColor
            ' The stroke scales as 2 px per dpi unit, but never drops below 1.15 px. At dpi 0.5
            ' the product is 1.0, so 1.15 is used.
            _glyph.StrokeWidth = Math.Max(1.15F, 2.0F * dpi)

            ' The path is disposed right after drawing. A Nothing result means the box was too
            ' small for a glyph and nothing is stroked.
            Using path = ResolvePremiumCheckGlyphPath(boxRect, dpi)
                If path IsNot Nothing Then canvas.DrawPath(path, _glyph)
            End Using
        End Sub

        ''' <summary>
        ''' Builds the check mark as two cubic curves inside the box, inset by 4 px per dpi unit.
        ''' All points are fractions of that inner rectangle, so the mark scales with the box.
        ''' Example: a 20 px box at dpi 1 gives a 12 px inner square. The stroke starts at (0.72,
        ''' 6.72), curves down to the bottom point at (4.56, 10.56), then rises to the end point at
        ''' (11.52, 1.92), all relative to the inner square's top-left corner.
        ''' </summary>
        Private Shared Function ResolvePremiumCheckGlyphPath(boxRect As SKRect, dpi As Single) As SKPath
            If boxRect.Width <= 1.0F OrElse boxRect.Height <= 1.0F Then Return Nothing

            Dim glyphInset = 4.0F * dpi
            Dim glyphRect As New SKRect(boxRect.Left + glyphInset, boxRect.Top + glyphInset, boxRect.Right - glyphInset, boxRect.Bottom - glyphInset)
            ' A box whose side is 2×glyphInset + 1 px or less at the current dpi has no room for a
            ' glyph.
            If glyphRect.Width <= 1.0F OrElse glyphRect.Height <= 1.0F Then Return Nothing

            Dim start As New SKPoint(glyphRect.Left + (glyphRect.Width * 0.06F), glyphRect.Top + (glyphRect.Height * 0.56F))
            Dim bottom As New SKPoint(glyphRect.Left + (glyphRect.Width * 0.38F), glyphRect.Bottom - (glyphRect.Height * 0.12F))
            Dim [end] As New SKPoint(glyphRect.Right - (glyphRect.Width * 0.04F), glyphRect.Top + (glyphRect.Height * 0.16F))

            Dim path As New SKPath()
            path.MoveTo(start)
            path.CubicTo(
                glyphRect.Left + (glyphRect.Width * 0.18F), glyphRect.Top + (glyphRect.Height * 0.66F),
                glyphRect.Left + (glyphRect.Width * 0.27F), glyphRect.Bottom - (glyphRect.Height * 0.08F),
                bottom.X, bottom.Y)
            path.CubicTo(
                glyphRect.Left + (glyphRect.Width * 0.56F), glyphRect.Top + (glyphRect.Height * 0.62F),
                glyphRect.Right - (glyphRect.Width * 0.22F), glyphRect.Top + (glyphRect.Height * 0.28F),
                [end].X, [end].Y)

            Return path
        End Function

        Private Sub DrawLabel(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            textRect As SKRect,
            dpi As Single,
            text As String,
            cbTheme As IMASCheckBoxTheme,
            isEnabled As Boolean)

            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If textRect.Width <= 1.0F OrElse textRect.Height <= 1.0F Then Return
            ' An empty label draws nothing. The label rectangle still comes from the layout and is
            ' simply left blank.
            If String.IsNullOrEmpty(text) Then Return
            If cbTheme Is Nothing OrElse cbTheme.Text Is Nothing Then Return

            ' Only the enabled flag picks the text colour. Hover, press and check state do not
            ' change the label.
            Dim clr = If(isEnabled, cbTheme.Text.Normal, cbTheme.Text.Disabled)

            Privarex.UI.Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, textRect, dpi, Privarex.UI.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, clr, Privarex.UI.Values.TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' The order of the checks sets the priority: Disabled, Pressed, Focused, Hovered, Checked,
        ''' then Enabled. For example, a checked, focused box under the mouse resolves to Focused,
        ''' and any disabled box resolves to Disabled whatever its other flags are.
        ''' </summary>
        Private Shared Function ResolveCheckBoxDRAVOLIOInteractionState(
            isEnabled As Boolean,
            isHover As Boolean,
            isPressed As Boolean,
            hasFocus As Boolean,
            isChecked As Boolean) As DRAVOLIOInteractionState

            If Not isEnabled Then Return DRAVOLIOInteractionState.Disabled
            If isPressed Then Return DRAVOLIOInteractionState.Pressed
            If hasFocus Then Return DRAVOLIOInteractionState.Focused
            If isHover Then Return DRAVOLIOInteractionState.Hovered
            If isChecked Then Return DRAVOLIOInteractionState.Checked

            Return DRAVOLIOInteractionState.Enabled
        End Function

    End Class

End Namespace
