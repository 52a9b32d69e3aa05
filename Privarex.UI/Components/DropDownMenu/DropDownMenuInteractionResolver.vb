' Works out how a drop-down menu row looks for its interaction state, then paints that state's
' overlay with SkiaSharp. ResolveRowState reads the per-level hover and open index paths of a
' DropDownMenuState to classify a row. The text color, chevron color and DrawRowOverlay methods
' take that state and look up the theme's fill and ring colors through
' ResolveMenuInteractionColors. They scale those colors by menu-specific strengths from
' DRAVOLIOInteractionStateVisualResolver. DrawRowOverlay paints a vertical gradient body first and
' the rim stroke over it, rounding only the corners that meet the panel edge. The class holds no
' fields, so results depend only on the arguments and the theme they reach.
Imports Privarex.UI.Architecture
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components.DropDownMenu

    Friend NotInheritable Class DropDownMenuInteractionResolver

        ''' <summary>
        ''' Classifies one row at one level. Hover wins over open, so a row whose index matches both
        ''' the hover and the open entry reports Hovered. Only None, Disabled, Hovered and Selected
        ''' come out of here; Pressed and Focused never do. A disabled menu reports Disabled for
        ''' every row before any index is consulted.
        ''' </summary>
        Friend Function ResolveRowState(
            m As DropDownMenuState,
            level As Integer,
            rowIndex As Integer) As DRAVOLIOInteractionState

            If m Is Nothing Then Return DRAVOLIOInteractionState.None
            If Not m.Enabled Then Return DRAVOLIOInteractionState.Disabled

            Dim hoverIdx As Integer = ResolveHoverIndex(m, level)
            Dim openIdx As Integer = ResolveOpenIndex(m, level)

            If rowIndex = hoverIdx Then Return DRAVOLIOInteractionState.Hovered
            If rowIndex = openIdx Then Return DRAVOLIOInteractionState.Selected

            Return DRAVOLIOInteractionState.None
        End Function

        ''' <summary>
        ''' Returns the hover path entry for the level, or -1 when the state, the path or that level
        ''' is missing. Level 0 reads the first entry.
        ''' </summary>
        Friend Function ResolveHoverIndex(
            m As DropDownMenuState,
            level As Integer) As Integer

            If m Is Nothing Then Return -1
            If m.HoverPath Is Nothing Then Return -1
            If level < 0 OrElse level >= m.HoverPath.Count Then Return -1
            Return m.HoverPath(level)
        End Function

        ''' <summary>
        ''' Same contract as ResolveHoverIndex, reading OpenPath instead of HoverPath.
        ''' </summary>
        Friend Function ResolveOpenIndex(
            m As DropDownMenuState,
            level As Integer) As Integer

            If m Is Nothing Then Return -1
            If m.OpenPath Is Nothing Then Return -1
            If level < 0 OrElse level >= m.OpenPath.Count Then Return -1
            Return m.OpenPath(level)
        End Function

        ''' <summary>
        ''' True for every state except None, including Disabled, so a disabled row still gets an
        ''' overlay.
        ''' </summary>
        Friend Function ShouldDrawRowOverlay(state As DRAVOLIOInteractionState) As Boolean
            Return state <> DRAVOLIOInteractionState.None
        End Function

        Friend Function ResolveTextColor(
            ctx As DRAVOLIOThemeContext,
            rowState As DRAVOLIOInteractionState,
            menuEnabled As Boolean,
            menuTheme As Theming.IMASMenuTheme) As SkiaSharp.SKColor

            ' Falls back to plain white when theme data is missing rather than throwing.
            If ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse menuTheme Is Nothing Then
                Return SkiaSharp.SKColors.White
            End If

            Dim baseTextColor As SkiaSharp.SKColor =
                If(menuEnabled, menuTheme.ItemText.Text, menuTheme.ItemText.TextDisabled)

            ' Covers a disabled row and any row of a disabled menu. This branch returns before the
            ' ring lookup, so the Disabled palette never tints text.
            If rowState = DRAVOLIOInteractionState.Disabled OrElse Not menuEnabled Then
                Return ColorMath.Mix(
                    baseTextColor,
                    DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Disabled,
                    0.42F)
            End If

            Dim palette = ResolveMenuInteractionColors(rowState, ctx.Theme)
            Dim strength As Single = ResolveRingStrength(rowState)

            ' A transparent ring or zero strength leaves the base color unchanged. Otherwise the
            ' Mix weight is the per-state factor times strength; for example, Selected at strength
            ' 1 gives 0.24, and at 0.5 gives 0.12.
            If palette.Ring.Alpha = 0 OrElse strength <= 0F Then Return baseTextColor

            Select Case rowState
                Case DRAVOLIOInteractionState.Hovered
                    Return ColorMath.Mix(baseTextColor, palette.Ring, 0.16F * strength)
                Case DRAVOLIOInteractionState.Selected
                    Return ColorMath.Mix(baseTextColor, palette.Ring, 0.24F * strength)
                Case DRAVOLIOInteractionState.Pressed
                    Return ColorMath.Mix(baseTextColor, palette.Ring, 0.18F * strength)
                Case DRAVOLIOInteractionState.Focused
                    Return ColorMath.Mix(baseTextColor, palette.Ring, 0.18F * strength)
                ' None lands here. Disabled has already returned above.
                Case Else
                    Return baseTextColor
            End Select
        End Function

        ''' <summary>
        ''' Mirrors ResolveTextColor for the chevron, using the icon colors and heavier weights:
        ''' 0.46 for disabled, and 0.18, 0.28, 0.2 and 0.2 for hovered, selected, pressed and
        ''' focused.
        ''' </summary>
        Friend Function ResolveChevronColor(
            ctx As DRAVOLIOThemeContext,
            rowState As DRAVOLIOInteractionState,
            menuEnabled As Boolean,
            menuTheme As Theming.IMASMenuTheme) As SkiaSharp.SKColor

            If ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse menuTheme Is Nothing Then
                Return SkiaSharp.SKColors.White
            End If

            Dim baseChevronColor As SkiaSharp.SKColor =
                If(menuEnabled, menuTheme.ItemText.Icon, menuTheme.ItemText.IconMuted)

            If rowState = DRAVOLIOInteractionState.Disabled OrElse Not menuEnabled Then
                Return ColorMath.Mix(
                    baseChevronColor,
                    DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Disabled,
                    0.46F)
            End If

            Dim palette = ResolveMenuInteractionColors(rowState, ctx.Theme)
            Dim strength As Single = ResolveRingStrength(rowState)

            If palette.Ring.Alpha = 0 OrElse strength <= 0F Then Return baseChevronColor

            Select Case rowState
                Case DRAVOLIOInteractionState.Hovered
                    Return ColorMath.Mix(baseChevronColor, palette.Ring, 0.18F * strength)
                Case DRAVOLIOInteractionState.Selected
                    Return ColorMath.Mix(baseChevronColor, palette.Ring, 0.28F * strength)
                Case DRAVOLIOInteractionState.Pressed
                    Return ColorMath.Mix(baseChevronColor, palette.Ring, 0.2F * strength)
                Case DRAVOLIOInteractionState.Focused
                    Return ColorMath.Mix(baseChevronColor, palette.Ring, 0.2F * strength)
                Case Else
                    Return baseChevronColor
            End Select
        End Function

        Friend Sub DrawRowOverlay(
            canvas As SkiaSharp.SKCanvas,
            ctx As DRAVOLIOThemeContext,
            dpi As Single,
            r As SkiaSharp.SKRect,
            panelCornerPx As Single,
            isFirst As Boolean,
            isLast As Boolean,
            state As DRAVOLIOInteractionState,
            isDisabled As Boolean,
            itemSurface As Theming.DRAVOLIOMenuItemSurfaceTheme)

            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            ' Skips rows two pixels or less in either dimension. The snapped rect is checked again
            ' further down.
            If r.Width <= 2F OrElse r.Height <= 2F Then Exit Sub

            dpi = PixelSnap.SafeDpi(dpi)

            Dim appTheme As IMASAppTheme = ctx.Theme : If appTheme Is Nothing Then Exit Sub

            ' Disabled rows don't animate; force full disabled appearance
            Dim forcedState As DRAVOLIOInteractionState =
        If(isDisabled, DRAVOLIOInteractionState.Disabled, state)

            ' A None state yields an all-transparent palette, so the exit below draws nothing for
            ' rows without interaction.
            Dim palette = ResolveMenuInteractionColors(forcedState, appTheme)

            ' No interaction paint at all -> nothing to draw
            If palette.Fill.Alpha = &H00 AndAlso palette.Ring.Alpha = &H00 Then Exit Sub

            Dim fillStrength As Single = ResolveFillStrength(forcedState)
            Dim ringStrength As Single = ResolveRingStrength(forcedState)
            Dim metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1F, -1F, -1F, -1F)
            Dim baseR As SkiaSharp.SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(r, metrics)

            If baseR.Width <= 1F OrElse baseR.Height <= 1F Then Exit Sub

            ' Only corners that touch the panel outline take the panel radius. The first row
            ' rounds its top corners and the last row its bottom ones, a single row that is both
            ' rounds all four, and middle rows stay square so the overlay fits the panel's rounded
            ' shape.
            Dim tl As Single =
        If(isFirst, PixelSnap.SafeRadius(panelCornerPx), 0F)
            Dim tr As Single =
        If(isFirst, PixelSnap.SafeRadius(panelCornerPx), 0F)
            Dim br As Single =
        If(isLast, PixelSnap.SafeRadius(panelCornerPx), 0F)
            Dim bl As Single =
        If(isLast, PixelSnap.SafeRadius(panelCornerPx), 0F)

            ' These stay transparent unless the body fill resolves a visible color, which lets the
            ' gradient step be skipped entirely.
            Dim fillTopColor As SkiaSharp.SKColor = SkiaSharp.SKColors.Transparent
            Dim fillBottomColor As SkiaSharp.SKColor = SkiaSharp.SKColors.Transparent

            ' ---------- FILL overlay ----------
            If fillStrength > 0F Then

                ' theme-owned body fill
                ResolveMenuRowBodyFill(
            itemSurface,
            appTheme,
            forcedState,
            palette.Fill,
            fillStrength,
            fillTopColor,
            fillBottomColor)

            End If

            ' Builds a three-stop vertical gradient. The middle stop, at 52% of the height, is
            ' itself a 0.52 mix of the two end colors.
            If fillTopColor.Alpha > 0 OrElse fillBottomColor.Alpha > 0 Then
                Using shader As SkiaSharp.SKShader = SkiaSharp.SKShader.CreateLinearGradient(
            New SkiaSharp.SKPoint(baseR.Left, baseR.Top),
            New SkiaSharp.SKPoint(baseR.Left, baseR.Bottom),
            New SkiaSharp.SKColor() {fillTopColor, ColorMath.Mix(fillTopColor, fillBottomColor, 0.52F), fillBottomColor},
            New Single() {0F, 0.52F, 1F},
            SkiaSharp.SKShaderTileMode.Clamp)

                    ' The shader supplies the color. The white Color keeps the paint fully opaque
                    ' so it does not scale down the gradient's alpha.
                    Using paint As New SkiaSharp.SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SkiaSharp.SKPaintStyle.Fill,
                .Shader = shader,
                .Color = SkiaSharp.SKColors.White,
                .BlendMode = SkiaSharp.SKBlendMode.SrcOver
            }

                        ' Uses the same per-corner radii as the rim, so the fill and rim outlines
                        ' match.
                        Using rr As New SkiaSharp.SKRoundRect()

                        rr.SetRectRadii(
                    baseR,
                    New SkiaSharp.SKPoint() {
                        New SkiaSharp.SKPoint(tl, tl),
                        New SkiaSharp.SKPoint(tr, tr),
                        New SkiaSharp.SKPoint(br, br),
                        New SkiaSharp.SKPoint(bl, bl)
                    })

                        canvas.DrawRoundRect(rr, paint)
                        End Using

                    End Using

                End Using
            End If

            ' ---------- RING overlay ----------
            DrawMenuRowRim(
        canvas,
        dpi,
        baseR,
        tl,
        tr,
        br,
        bl,
        itemSurface,
        forcedState,
        palette.Ring,
        ringStrength)

        End Sub

        ''' <summary>
        ''' Derives the gradient ends by pulling the theme's interaction fill toward the foundation
        ''' surface colors. The pull weight shrinks as fillStrength grows, so stronger states keep
        ''' more of the fill color. For example, Hovered at fillStrength 1 gives a top weight of
        ''' 0.18-0.08=0.10 toward SurfaceTop and a bottom weight of 0.14-0.06=0.08 toward
        ''' SurfaceMid. Clamp01 holds weights in 0..1, so the Hovered top weight reaches 0 once
        ''' fillStrength passes 2.25.
        ''' </summary>
        Private Shared Sub ResolveMenuRowBodyFill(
    itemSurface As Theming.DRAVOLIOMenuItemSurfaceTheme,
    appTheme As IMASAppTheme,
    state As DRAVOLIOInteractionState,
    fillColor As SkiaSharp.SKColor,
    fillStrength As Single,
    ByRef fillTop As SkiaSharp.SKColor,
    ByRef fillBottom As SkiaSharp.SKColor)

            ' Resets the outputs first, so the early exit and any state without a case, such as
            ' None, leave both ends transparent.
            fillTop = SkiaSharp.SKColors.Transparent
            fillBottom = SkiaSharp.SKColors.Transparent

            If appTheme Is Nothing OrElse fillColor.Alpha = 0 Then Exit Sub

            Dim surfaceTop As SkiaSharp.SKColor = DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceTop
            Dim surfaceMid As SkiaSharp.SKColor = DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceMid
            Dim surfaceBot As SkiaSharp.SKColor = DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceBot

            Select Case state

                Case DRAVOLIOInteractionState.Hovered

                    fillTop = ColorMath.Mix(
                fillColor,
                surfaceTop,
                Clamp01(0.18F - (fillStrength * 0.08F)))

                    fillBottom = ColorMath.Mix(
                fillColor,
                surfaceMid,
                Clamp01(0.14F - (fillStrength * 0.06F)))

                Case DRAVOLIOInteractionState.Selected

                    fillTop = ColorMath.Mix(
                fillColor,
                surfaceTop,
                Clamp01(0.12F - (fillStrength * 0.06F)))

                    fillBottom = ColorMath.Mix(
                fillColor,
                surfaceMid,
                Clamp01(0.1F - (fillStrength * 0.05F)))

                ' Pressed pairs SurfaceMid and SurfaceBot instead of SurfaceTop and SurfaceMid.
                Case DRAVOLIOInteractionState.Pressed

                    fillTop = ColorMath.Mix(
                fillColor,
                surfaceMid,
                Clamp01(0.2F - (fillStrength * 0.05F)))

                    fillBottom = ColorMath.Mix(
                fillColor,
                surfaceBot,
                Clamp01(0.18F - (fillStrength * 0.05F)))

                Case DRAVOLIOInteractionState.Focused

                    fillTop = ColorMath.Mix(
                fillColor,
                surfaceTop,
                Clamp01(0.16F - (fillStrength * 0.07F)))

                    fillBottom = ColorMath.Mix(
                fillColor,
                surfaceMid,
                Clamp01(0.13F - (fillStrength * 0.05F)))

                ' Disabled pulls furthest toward the surface, with base weights of 0.28 and 0.24.
                Case DRAVOLIOInteractionState.Disabled

                    fillTop = ColorMath.Mix(
                fillColor,
                surfaceTop,
                Clamp01(0.28F - (fillStrength * 0.06F)))

                    fillBottom = ColorMath.Mix(
                fillColor,
                surfaceMid,
                Clamp01(0.24F - (fillStrength * 0.05F)))

            End Select

        End Sub

        ''' <summary>
        ''' Strokes a rim whose color is the item surface border pulled toward the ring color, and
        ''' whose alpha is a per-state base times ringStrength. The color weight is 0.56 times
        ''' ringStrength, clamped, so a strength of about 1.79 or more gives the pure ring color.
        ''' </summary>
        Private Shared Sub DrawMenuRowRim(
    canvas As SkiaSharp.SKCanvas,
    dpi As Single,
    baseR As SkiaSharp.SKRect,
    tl As Single,
    tr As Single,
    br As Single,
    bl As Single,
    itemSurface As Theming.DRAVOLIOMenuItemSurfaceTheme,
    state As DRAVOLIOInteractionState,
    ringColor As SkiaSharp.SKColor,
    ringStrength As Single)

            If canvas Is Nothing OrElse baseR.Width <= 1F OrElse baseR.Height <= 1F Then Exit Sub
            If ringStrength <= 0F OrElse ringColor.Alpha = 0 Then Exit Sub

            Dim borderColor As SkiaSharp.SKColor =
        ColorMath.Mix(itemSurface.Border, ringColor, Clamp01(0.56F * ringStrength))

            Dim ringAlpha As Byte

            ' CInt rounds half to even. For example, Selected at 0.25 gives 9.5, stored as 10, and
            ' Hovered at 1 gives 28. ClampByte caps large strengths at 255, and None exits without
            ' drawing.
            Select Case state
                Case DRAVOLIOInteractionState.Hovered
                    ringAlpha = ClampByte(CInt(28F * ringStrength))

                Case DRAVOLIOInteractionState.Selected
                    ringAlpha = ClampByte(CInt(38F * ringStrength))

                Case DRAVOLIOInteractionState.Pressed
                    ringAlpha = ClampByte(CInt(18F * ringStrength))

                Case DRAVOLIOInteractionState.Focused
                    ringAlpha = ClampByte(CInt(30F * ringStrength))

                Case DRAVOLIOInteractionState.Disabled
                    ringAlpha = ClampByte(CInt(14F * ringStrength))

                Case Else
                    Exit Sub
            End Select

            ' Stroke width is 0.95 per dpi unit but never under one pixel; for example, a dpi of 2
            ' gives 1.9.
            Dim strokePx As Single = Math.Max(1F, 0.95F * dpi)

            ' WithAlpha replaces the mixed color's own alpha with ringAlpha, so only the per-state
            ' alpha controls opacity.
            Using strokePen As New SkiaSharp.SKPaint() With {
        .IsAntialias = True,
        .IsDither = False,
        .Style = SkiaSharp.SKPaintStyle.Stroke,
        .StrokeJoin = SkiaSharp.SKStrokeJoin.Round,
        .StrokeCap = SkiaSharp.SKStrokeCap.Round,
        .StrokeWidth = strokePx,
        .Color = borderColor.WithAlpha(ringAlpha)
    }

                Using rr As New SkiaSharp.SKRoundRect()
                ' Insetting by half the stroke width keeps the centered stroke inside baseR, so it
                ' stays over the fill. The corner radii are not reduced for the inset.
                rr.SetRectRadii(
            PixelSnap.InsetAll(baseR, strokePx * 0.5F),
            New SkiaSharp.SKPoint() {
                New SkiaSharp.SKPoint(tl, tl),
                New SkiaSharp.SKPoint(tr, tr),
                New SkiaSharp.SKPoint(br, br),
                New SkiaSharp.SKPoint(bl, bl)
            })

                canvas.DrawRoundRect(rr, strokePen)
                End Using

            End Using
        End Sub

        ''' <summary>
        ''' Starts with both colors transparent and fills in only what the theme enables for the
        ''' state. None, and themes without an Interaction section, therefore get nothing. Disabled
        ''' differs: its fill honours DisabledFill.Enabled, but its ring is always the semantic
        ''' disabled color.
        ''' </summary>
        Private Shared Function ResolveMenuInteractionColors(
            st As DRAVOLIOInteractionState,
            theme As IMASAppTheme) As MenuInteractionColors

            Dim c As New MenuInteractionColors()
            c.Fill = SkiaSharp.SKColors.Transparent
            c.Ring = SkiaSharp.SKColors.Transparent

            If theme Is Nothing OrElse DRAVOLIOAppThemeContracts.Foundation(theme).Interaction Is Nothing Then Return c

            Select Case st
                Case DRAVOLIOInteractionState.Hovered
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Hover.Fill.Enabled Then c.Fill = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Hover.Fill.Color
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Hover.Ring.Enabled Then c.Ring = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Hover.Ring.Color
                Case DRAVOLIOInteractionState.Pressed
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Pressed.Fill.Enabled Then c.Fill = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Pressed.Fill.Color
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Pressed.Ring.Enabled Then c.Ring = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Pressed.Ring.Color
                Case DRAVOLIOInteractionState.Selected
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Selected.Fill.Enabled Then c.Fill = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Selected.Fill.Color
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Selected.Ring.Enabled Then c.Ring = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Selected.Ring.Color
                Case DRAVOLIOInteractionState.Focused
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Focused.Fill.Enabled Then c.Fill = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Focused.Fill.Color
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Focused.Ring.Enabled Then c.Ring = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Focused.Ring.Color
                Case DRAVOLIOInteractionState.Disabled
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DisabledFill.Enabled Then
                        c.Fill = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DisabledFill.Color
                    End If
                    c.Ring = DRAVOLIOAppThemeContracts.Foundation(theme).Semantics.Disabled
            End Select

            Return c
        End Function

        ''' <summary>
        ''' Fill and ring pair. A zero alpha in Fill skips the body gradient, and a zero alpha in
        ''' Ring skips the rim.
        ''' </summary>
        Private Structure MenuInteractionColors
            Friend Fill As SkiaSharp.SKColor
            Friend Ring As SkiaSharp.SKColor
        End Structure

        ''' <summary>
        ''' Both strengths come from the shared visual resolver with the Menu control kind, so menu
        ''' rows follow that resolver's per-state tuning.
        ''' </summary>
        Private Shared Function ResolveFillStrength(st As DRAVOLIOInteractionState) As Single
            Return DRAVOLIOInteractionStateVisualResolver.ResolveFillStrength(CommonEnums.ControlKind.Menu, st)
        End Function

        Private Shared Function ResolveRingStrength(st As DRAVOLIOInteractionState) As Single
            Return DRAVOLIOInteractionStateVisualResolver.ResolveRingStrength(CommonEnums.ControlKind.Menu, st)
        End Function

        ''' <summary>
        ''' Maps NaN and either infinity to 0, so a bad weight leaves the color unmixed instead of
        ''' saturating it.
        ''' </summary>
        Private Shared Function Clamp01(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0F
            If v < 0F Then Return 0F
            If v > 1F Then Return 1F
            Return v
        End Function

        ''' <summary>
        ''' Saturates to 0..255 before converting, because CByte throws on values outside that
        ''' range.
        ''' </summary>
        Private Shared Function ClampByte(v As Integer) As Byte
            If v < 0 Then Return 0
            If v > 255 Then Return 255
            Return CByte(v)
        End Function
    End Class
End Namespace
