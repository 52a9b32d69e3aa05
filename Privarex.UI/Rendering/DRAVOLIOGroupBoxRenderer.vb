' Paints a group box with SkiaSharp from a render spec, and also supplies a paper-like surface
' material: a vertical three-stop gradient with faint ruled lines clipped to a rounded rectangle.
' Render checks its inputs and registers render scopes for the layers the spec needs. It then
' resolves a base rectangle and corner radius, and draws in a fixed order: shadow, surface, frame
' border, floating title plate with text, and separator. For the surface it tries the material
' gateway first and otherwise falls back to the acrylic or plain painter. The title layout is
' computed once and shared, so the notch cut out of the border lines up with the plate drawn on
' top of it. The renderer owns three painters that Dispose releases once, and after that Render
' draws nothing.
Imports SkiaSharp
Imports Privarex.UI.Theming
Imports Privarex.UI.General
Imports Privarex.UI.Values
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Architecture
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics

Namespace Rendering

    ''' <summary>
    ''' Surface material that fills a rounded rectangle with a top-to-bottom gradient and then
    ''' overlays thin, slightly slanted ruled lines whose alpha grows with the surface strength
    ''' level.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWarmPaperNativeSurfaceMaterial

        Implements IMASSurfaceMaterial

        ''' <summary>
        ''' Constant key for this material, so lookups must use exactly this string.
        ''' </summary>
        Public ReadOnly Property Id As String Implements IMASSurfaceMaterial.Id
            Get
                Return "surface.material.warm-paper.native"
            End Get
        End Property

        ''' <summary>
        ''' Returns without drawing on null inputs or when either side of the bounds is 0.5 px or
        ''' less, so degenerate rectangles never reach the shader or the clip.
        ''' </summary>
        Friend Sub Draw(canvas As SKCanvas, context As DRAVOLIOSurfaceMaterialContext) Implements IMASSurfaceMaterial.Draw
            If canvas Is Nothing OrElse context Is Nothing Then Return

            Dim r = context.BoundsPx
            Dim radius = context.CornerRadiusPx
            If r.Width <= 0.5F OrElse r.Height <= 0.5F Then Return

            Dim rr = DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(r, radius)
            ' LevelFactor is called with bounds 0 and 1, and the result only raises the alpha of
            ' the gradient stops and of the ruled lines.
            Dim level = DRAVOLIOSurfaceMaterialPaintUtils.LevelFactor(context.SurfaceStrengthLevel, 0F, 1F)

            ' Each stop adds up to 8 alpha with the level; for the top stop, level 0 gives alpha
            ' 242, level 1 gives 250 and level 0.5 gives 246. With the level kept inside 0 to 1,
            ' every stop stays below 255, so CByte cannot overflow.
            Dim top = New SKColor(255, 251, 240, CByte(242 + CInt(level * 8F)))
            Dim mid = New SKColor(249, 241, 223, CByte(238 + CInt(level * 8F)))
            Dim bot = New SKColor(239, 225, 202, CByte(236 + CInt(level * 8F)))

            ' The gradient runs vertically along the left edge with the middle stop at 55 percent;
            ' Clamp keeps the end colours beyond the rectangle.
            Using shader = SKShader.CreateLinearGradient(
            New SKPoint(r.Left, r.Top),
            New SKPoint(r.Left, r.Bottom),
            New SKColor() {top, mid, bot},
            New Single() {0F, 0.55F, 1F},
            SKShaderTileMode.Clamp)

                Using p As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill,
            .Shader = shader
        }

                    canvas.DrawRoundRect(rr, p)
                End Using
            End Using

            ' The clip to the same rounded rectangle keeps the ruled lines inside the corners; the
            ' Restore after the loop must stay paired with this Save.
            canvas.Save()
            canvas.ClipRoundRect(rr, SKClipOperation.Intersect, True)

            ' The stroke is at least 1 px wide whatever the DPI, and its alpha goes from 14 at
            ' level 0 to 22 at level 1.
            Using p As New SKPaint() With {
        .IsAntialias = True,
        .Style = SKPaintStyle.Stroke,
        .StrokeWidth = Math.Max(1.0F, context.Dpi),
        .Color = New SKColor(140, 108, 64, CByte(14 + CInt(level * 8F)))
    }

                Dim startY = r.Top + 7.0F * context.Dpi
                ' The spacing is the larger of 9 px per DPI unit and one eighteenth of the height.
                ' At DPI 1 and height 360 the step is 20, and lines start 7 px down, giving 18
                ' lines. At height 100 the step falls back to 9.
                Dim step0 = Math.Max(9.0F * context.Dpi, r.Height / 18.0F)

                Dim y = startY
                While y < r.Bottom
                    ' Lines are inset 12 px per DPI unit from each side and drop 0.8 px per DPI
                    ' unit from left to right, so each is slightly slanted.
                    canvas.DrawLine(r.Left + 12.0F * context.Dpi, y, r.Right - 12.0F * context.Dpi, y + 0.8F * context.Dpi, p)
                    y += step0
                End While
            End Using

            canvas.Restore()
        End Sub

    End Class

    ''' <summary>
    ''' Stateless between calls apart from the owned painters; every drawing decision comes from the
    ''' spec and theme context passed to Render.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOGroupBoxRenderer
        Implements IDisposable

        ''' <summary>
        ''' TransparentFrame draws neither the shadow nor any surface, leaving only the border,
        ''' title and separator.
        ''' </summary>
        Friend Enum GroupBoxRenderSurfaceSource
            Acrylic
            Plain
            TransparentFrame
        End Enum

        Friend Enum GroupBoxRenderBorderRecipe
            ListSurface
            AcrylicSurface
        End Enum

        ''' <summary>
        ''' Selects which title plate visual set is taken from the theme; values other than Soft and
        ''' Strong resolve to Premium.
        ''' </summary>
        Friend Enum GroupBoxRenderTitlePlateStrength
            Soft
            Premium
            Strong
        End Enum

        Friend Structure RenderSpec
            Friend Title As String
            Friend SurfaceSource As GroupBoxRenderSurfaceSource
            Friend BorderRecipe As GroupBoxRenderBorderRecipe
            Friend BorderStrength As DRAVOLIOSurfaceFrameStrength
            Friend SurfaceMaterialKey As String
            Friend DrawShadow As Boolean
            Friend DrawSeparator As Boolean
            Friend DrawPremiumBorder As Boolean
            Friend Enabled As Boolean
            Friend TitleNotchEnabled As Boolean
            Friend TitlePlateStrength As GroupBoxRenderTitlePlateStrength
            ''' <summary>
            ''' Fraction of the plate height lifted above the base rectangle's top edge. Values
            ''' outside 0 to 1 are clamped, and 0 or less, or NaN, falls back to 0.38.
            ''' </summary>
            Friend TitleLift As Single
        End Structure

        ''' <summary>
        ''' HasValue False means no title is drawn and the border is drawn without a notch; the
        ''' rectangles are in device pixels after half-pixel snapping.
        ''' </summary>
        Private Structure TitleLayout
            Friend HasValue As Boolean
            Friend PlateRect As SKRect
            Friend TextRect As SKRect
            Friend CutRect As SKRect
            Friend PlateRadiusPx As Single
        End Structure

        ''' <summary>
        ''' Owned painters reused across Render calls and released only in Dispose.
        ''' </summary>
        Private ReadOnly _surface As New DRAVOLIOVisualPrimitivesPainter()
        Private ReadOnly _shadow As New DRAVOLIOShadowPainter()
        Private ReadOnly _frameBorder As New DRAVOLIOSurfaceFrameBorderPainter()
        Private _disposed As Boolean

        Friend Sub Render(canvas As SKCanvas,
                      ctx As DRAVOLIOThemeContext,
                      contract As DRAVOLIOResolvedComponentContract,
                      boundsPx As SKRect,
                      spec As RenderSpec,
                      Optional titlePlateContract As DRAVOLIOResolvedComponentContract = Nothing)
            ' Guards for disposal, null inputs and bounds of 2 px or less; all of them exit
            ' silently without drawing.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse contract Is Nothing Then Return
            If boundsPx.Width <= 2.0F OrElse boundsPx.Height <= 2.0F Then Return

            ' The component scope declares exactly the layers BuildRequiredLayers derives from the
            ' spec, so adding a drawing step here means updating that function too.
            Dim componentScope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOGroupBox)(
            NameOf(DRAVOLIOGroupBoxRenderer),
            contract,
            BuildRequiredLayers(spec))

            ' Without a separate title plate contract, the main contract also supplies the plate
            ' and cut radii. A separate contract gets its own scope only when there is a visible
            ' title, and that scope must cover a surface or text layer.
            If titlePlateContract Is Nothing Then
                titlePlateContract = contract
            ElseIf HasTitle(spec.Title) Then
                Dim titlePlateScope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOGroupBox)(
                NameOf(DRAVOLIOGroupBoxRenderer),
                titlePlateContract,
                New DRAVOLIORenderLayer() {DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Text})
                titlePlateScope.RequireAnyLayer(New DRAVOLIORenderLayer() {DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Text})
            End If

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim metricsCtx As DRAVOLIOSurfaceInteractionRing.Metrics
            Dim baseRect As SKRect
            Dim rr As Single

            ' The base rectangle comes from the outer bounds; if it cannot be resolved, nothing at
            ' all is drawn, not even the shadow.
            If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(boundsPx, dpi, metricsCtx, baseRect) Then Return
            rr = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, baseRect, dpi)
            rr = PixelSnap.SafeRadius(rr)

            ' Uses the same condition that adds the Shadow layer in BuildRequiredLayers; the two
            ' must change together.
            If spec.DrawShadow AndAlso spec.SurfaceSource <> GroupBoxRenderSurfaceSource.TransparentFrame Then
                _shadow.DrawLayeredShadow(canvas, boundsPx, contract, dpi, ctx.SurfaceTheme)
            End If

            Dim surfaceHandled = False
            ' The gateway gets the base rectangle, material key, resolved radius and the numeric
            ' border level. If it reports that it drew the surface, the built-in painters are
            ' skipped.
            If spec.SurfaceSource <> GroupBoxRenderSurfaceSource.TransparentFrame Then
                surfaceHandled = DRAVOLIOSurfaceMaterialComponentGateway.TryDrawGroupBoxSurface(
                canvas,
                ctx,
                baseRect,
                spec.SurfaceMaterialKey,
                dpi,
                rr,
                1.0F,
                4,
                ResolveBorderStrengthLevel(spec.BorderStrength),
                spec.BorderStrength)
            End If

            ' Acrylic paints from the outer bounds while Plain uses the base rectangle;
            ' TransparentFrame matches neither case and leaves the surface empty.
            If Not surfaceHandled Then
                Select Case spec.SurfaceSource
                    Case GroupBoxRenderSurfaceSource.Acrylic
                        _surface.DrawAcrylicSurface(canvas, ctx, boundsPx, dpi, contract)
                    Case GroupBoxRenderSurfaceSource.Plain
                        DrawPlainSurface(canvas, ctx, baseRect, rr, dpi, spec.Enabled)
                End Select
            End If

            ' Built once so the border notch and the plate use identical rectangles; an empty
            ' layout turns off both the notch and the title.
            Dim title As TitleLayout = BuildTitleLayout(ctx, baseRect, dpi, spec.Title, spec.TitleLift, titlePlateContract)

            ' The border is drawn before the title so the plate sits on top of any border pixels
            ' near the notch.
            If spec.DrawPremiumBorder Then
                DrawFrameBorder(canvas, ctx, baseRect, rr, dpi, spec, title, titlePlateContract)
            End If

            DrawFloatingTitle(canvas, ctx, dpi, spec, title)

            If spec.DrawSeparator Then
                DrawSeparator(canvas, ctx, baseRect, dpi, spec.Enabled)
            End If
        End Sub

        ''' <summary>
        ''' Maps Level1 to Level5 onto 1 to 5; any other enum value, including ones added later,
        ''' becomes 6.
        ''' </summary>
        Private Shared Function ResolveBorderStrengthLevel(value As DRAVOLIOSurfaceFrameStrength) As Integer
            Select Case value
                Case DRAVOLIOSurfaceFrameStrength.Level1
                    Return 1
                Case DRAVOLIOSurfaceFrameStrength.Level2
                    Return 2
                Case DRAVOLIOSurfaceFrameStrength.Level3
                    Return 3
                Case DRAVOLIOSurfaceFrameStrength.Level4
                    Return 4
                Case DRAVOLIOSurfaceFrameStrength.Level5
                    Return 5
                Case Else
                    Return 6
            End Select
        End Function

        ''' <summary>
        ''' Surface is always required; Shadow follows the same condition Render uses to draw it,
        ''' and Text is required only for a non-blank title.
        ''' </summary>
        Private Shared Function BuildRequiredLayers(spec As RenderSpec) As DRAVOLIORenderLayer()
            Dim layers As New List(Of DRAVOLIORenderLayer)()
            layers.Add(DRAVOLIORenderLayer.Surface)

            If spec.DrawShadow AndAlso spec.SurfaceSource <> GroupBoxRenderSurfaceSource.TransparentFrame Then
                layers.Add(DRAVOLIORenderLayer.Shadow)
            End If

            If HasTitle(spec.Title) Then
                layers.Add(DRAVOLIORenderLayer.Text)
            End If

            Return layers.ToArray()
        End Function

        ''' <summary>
        ''' Whitespace-only titles count as absent, which agrees with the Trim and empty check in
        ''' BuildTitleLayout and DrawFloatingTitle.
        ''' </summary>
        Private Shared Function HasTitle(title As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(title)
        End Function


        ''' <summary>
        ''' Draws the themed frame border, and when a notch is enabled and a title layout exists,
        ''' cuts out the area around the title plate first.
        ''' </summary>
        Private Sub DrawFrameBorder(canvas As SKCanvas,
                           ctx As DRAVOLIOThemeContext,
                           baseRect As SKRect,
                           radius As Single,
                           dpi As Single,
                           spec As RenderSpec,
                           titleLayout As TitleLayout,
                           titlePlateContract As DRAVOLIOResolvedComponentContract)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return

            Dim borderSpec = BuildFrameBorderSpec(ctx, spec.BorderRecipe, spec.BorderStrength, spec.Enabled)
            borderSpec = ScaleBorderSpec(borderSpec, dpi)

            ' Without a notch or without a title, the whole border is drawn with no clipping.
            If Not spec.TitleNotchEnabled OrElse Not titleLayout.HasValue Then
                _frameBorder.Draw(canvas, baseRect, radius, dpi, borderSpec)
                Return
            End If

            ' A Difference clip removes the rounded cut rectangle from the drawable area.
            ' RestoreToCount in Finally undoes the clip even if the painter throws, and Using
            ' disposes the path.
            Using cutPath = BuildTitleCutPath(titleLayout, dpi, titlePlateContract)
                Dim save = canvas.Save()
                Try
                    canvas.ClipPath(cutPath, SKClipOperation.Difference, True)
                    _frameBorder.Draw(canvas, baseRect, radius, dpi, borderSpec)
                Finally
                    canvas.RestoreToCount(save)
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Builds the border from the theme's frame surface family and the requested strength, with
        ''' Level5 passed as the other strength argument and a scale of 1. Returns Nothing when the
        ''' theme or its frame surface is missing.
        ''' </summary>
        Private Shared Function BuildFrameBorderSpec(
        ctx As DRAVOLIOThemeContext,
        recipe As GroupBoxRenderBorderRecipe,
        strength As DRAVOLIOSurfaceFrameStrength,
        enabled As Boolean) As DRAVOLIOSurfaceFrameBorderSpec
            If ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(ctx.Theme).FrameSurface Is Nothing Then
                Return Nothing
            End If

            Dim border = DRAVOLIOSurfaceFrameFactory.Build(
            DRAVOLIOAppThemeContracts.Families(ctx.Theme).FrameSurface,
            DRAVOLIOSurfaceFrameStrength.Level5,
            strength,
            1.0F).Border

            ' Disabled borders keep their colours but scale each alpha separately; for example, an
            ' outer alpha of 200 becomes 110 and a glow alpha of 200 becomes 70.
            If Not enabled Then
                border.OuterColor = ColorMath.ScaleAlpha(border.OuterColor, 0.55F)
                border.InnerColor = ColorMath.ScaleAlpha(border.InnerColor, 0.45F)
                border.HairlineColor = ColorMath.ScaleAlpha(border.HairlineColor, 0.5F)
                border.GlowColor = ColorMath.ScaleAlpha(border.GlowColor, 0.35F)
            End If

            Return border
        End Function
        ''' <summary>
        ''' Converts the border widths from DPI-independent units to pixels with minimum floors. An
        ''' outer stroke of 0.4 gives 0.55 at DPI 1 because of the floor, and 0.8 at DPI 2. Only the
        ''' blur sigma may scale down to zero.
        ''' </summary>
        Private Shared Function ScaleBorderSpec(spec As DRAVOLIOSurfaceFrameBorderSpec, dpi As Single) As DRAVOLIOSurfaceFrameBorderSpec
            dpi = PixelSnap.SafeDpi(dpi)
            spec.OuterStrokePx = Math.Max(0.55F, spec.OuterStrokePx * dpi)
            spec.InnerStrokePx = Math.Max(0.5F, spec.InnerStrokePx * dpi)
            spec.HairlineStrokePx = Math.Max(0.6F, spec.HairlineStrokePx * dpi)
            spec.GlowStrokePx = Math.Max(0.55F, spec.GlowStrokePx * dpi)
            spec.InnerInsetPx = Math.Max(0.5F, spec.InnerInsetPx * dpi)
            spec.GlowBlurSigmaPx = Math.Max(0.0F, spec.GlowBlurSigmaPx * dpi)
            Return spec
        End Function

        ''' <summary>
        ''' Draws the plate first and then the trimmed title inside the text rectangle, using the
        ''' same Button style that BuildTitleLayout measured with, so the text fits the plate width.
        ''' </summary>
        Private Shared Sub DrawFloatingTitle(canvas As SKCanvas,
                                         ctx As DRAVOLIOThemeContext,
                                         dpi As Single,
                                         spec As RenderSpec,
                                         layout As TitleLayout)
            If Not layout.HasValue OrElse ctx Is Nothing OrElse ctx.Typography Is Nothing OrElse ctx.GroupBoxTheme Is Nothing Then Return

            ' The trim is repeated here because the layout can be valid only for a non-blank
            ' title, and the drawn string must match the measured one.
            Dim t = If(spec.Title, String.Empty).Trim()
            If t.Length = 0 Then Return

            DrawFloatingTitlePlate(canvas, ctx, layout.PlateRect, layout.PlateRadiusPx, dpi, spec.Enabled, spec.TitlePlateStrength)

            Dim textColor = If(spec.Enabled,
                           ctx.GroupBoxTheme.Text.Title,
                           ctx.GroupBoxTheme.Text.TitleDisabled)

            TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            t,
            layout.TextRect,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.Button,
            textColor,
            TypographyTextPrimitives.TextAlign.Left,
            False,
            New SKColor(),
            0.6F,
            18,
            0,
            0.75F,
            New SKColor(),
            New SKColor())
        End Sub

        ''' <summary>
        ''' Measures the title and places a plate 19 px per DPI unit tall, starting 18 px per DPI
        ''' unit from the left and lifted above the top edge. It also builds a slightly larger cut
        ''' rectangle for the border notch.
        ''' </summary>
        Private Shared Function BuildTitleLayout(
        ctx As DRAVOLIOThemeContext,
        baseRect As SKRect,
        dpi As Single,
        title As String,
        lift As Single,
        titlePlateContract As DRAVOLIOResolvedComponentContract) As TitleLayout
            Dim empty As New TitleLayout() With {
            .HasValue = False,
            .PlateRect = SKRect.Empty,
            .TextRect = SKRect.Empty,
            .CutRect = SKRect.Empty,
            .PlateRadiusPx = 0.0F
        }

            Dim t = If(title, String.Empty).Trim()
            If t.Length = 0 Then Return empty
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return empty

            ' Zero and negative lifts both become the 0.38 default after clamping, so a plate
            ' flush with the top edge is not possible; a lift of 1 puts the plate fully above the
            ' edge.
            lift = Clamp01(lift)
            If lift <= 0.0F Then lift = 0.38F

            ' The paint is used only for measuring, so its colour does not matter, but its style
            ' must stay the same as the one used when drawing.
            Dim textPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Button, SKColors.White)
            If textPaint Is Nothing Then Return empty

            Dim textWidth = DRAVOLIOShapedText.MeasureWidth(t, textPaint)
            Dim padX = 7.0F * dpi
            Dim plateH = 19.0F * dpi
            Dim plateW = textWidth + padX * 2.0F

            Dim startX = baseRect.Left + 18.0F * dpi
            ' Example at DPI 1, base left 0, top 20, right 300, text width 60: the plate width is
            ' 74, it runs from x 18 to 92 and from y 12.78 to 31.78, and the values are then
            ' snapped to half pixels.
            Dim startY = baseRect.Top - plateH * lift

            ' The right edge is clamped 12 px per DPI unit inside the base rectangle, so a long
            ' title gets a narrower plate; when the width drops to 2 px or less, no title is laid
            ' out.
            Dim endX = Math.Min(startX + plateW, baseRect.Right - 12.0F * dpi)
            Dim plateRect = PixelSnap.SnapRectHalf(New SKRect(startX, startY, endX, startY + plateH))

            If plateRect.Width <= 2.0F OrElse plateRect.Height <= 2.0F Then Return empty

            ' The text area is the plate minus the horizontal padding, so the text keeps 7 px per
            ' DPI unit of clearance on each side.
            Dim textRect = New SKRect(plateRect.Left + padX, plateRect.Top, plateRect.Right - padX, plateRect.Bottom)
            Dim cutExpandX = 4.0F * dpi
            Dim cutExpandTop = 2.0F * dpi
            Dim cutExpandBottom = 2.0F * dpi
            ' The cut area extends 4 px per DPI unit to each side and 2 px per DPI unit above and
            ' below the plate, leaving a gap between the plate and the border ends.
            Dim cutRect = PixelSnap.SnapRectHalf(
            New SKRect(
                plateRect.Left - cutExpandX,
                plateRect.Top - cutExpandTop,
                plateRect.Right + cutExpandX,
                plateRect.Bottom + cutExpandBottom))

            Dim plateRadius = DRAVOLIORadiusResolver.ResolveSurfacePx(titlePlateContract, plateRect, dpi)

            Return New TitleLayout() With {
            .HasValue = True,
            .PlateRect = plateRect,
            .TextRect = textRect,
            .CutRect = cutRect,
            .PlateRadiusPx = plateRadius
        }
        End Function
        ''' <summary>
        ''' Returns an empty path when there is no layout; the caller owns the path and must dispose
        ''' it. The radius is resolved against the larger cut rectangle, not the plate.
        ''' </summary>
        Private Shared Function BuildTitleCutPath(
        layout As TitleLayout,
        dpi As Single,
        titlePlateContract As DRAVOLIOResolvedComponentContract) As SKPath
            Dim path = New SKPath()
            If Not layout.HasValue Then Return path

            Dim cutRadius = DRAVOLIORadiusResolver.ResolveSurfacePx(titlePlateContract, layout.CutRect, dpi)
            path.AddRoundRect(layout.CutRect, cutRadius, cutRadius, SKPathDirection.Clockwise)
            Return path
        End Function

        ''' <summary>
        ''' Paints the plate in layers: an optional blurred shadow, a two-stop vertical gradient
        ''' fill, an outer stroke and an inset inner stroke. Each layer uses the disabled colour
        ''' variant when the box is disabled.
        ''' </summary>
        Private Shared Sub DrawFloatingTitlePlate(canvas As SKCanvas,
                                          ctx As DRAVOLIOThemeContext,
                                          r As SKRect,
                                          radius As Single,
                                          dpi As Single,
                                          enabled As Boolean,
                                          strength As GroupBoxRenderTitlePlateStrength)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.GroupBoxTheme Is Nothing OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

            Dim visual = ResolveTitlePlateVisual(ctx.GroupBoxTheme.TitlePlate, strength)
            Dim shadowColor = If(enabled, visual.Shadow, visual.DisabledShadow)
            Dim topColor = If(enabled, visual.Top, visual.DisabledTop)
            Dim bottomColor = If(enabled, visual.Bottom, visual.DisabledBottom)
            Dim outerStroke = If(enabled, visual.OuterStroke, visual.DisabledOuterStroke)
            Dim innerStroke = If(enabled, visual.InnerStroke, visual.DisabledInnerStroke)

            If shadowColor.Alpha > 0 Then
                ' The shadow rectangle is raised 1.4 px per DPI unit at the top and 0.2 at the
                ' bottom, then blurred by 1.2 px per DPI unit.
                Dim shadowRect = New SKRect(r.Left, r.Top - 1.4F * dpi, r.Right, r.Bottom - 0.2F * dpi)

                DRAVOLIOShadowPainter.DrawImmediateBlurredRoundRectShadow(
            canvas,
            shadowRect,
            radius,
            1.2F * dpi,
            shadowColor)
            End If

            Using shader = SKShader.CreateLinearGradient(
            New SKPoint(r.Left, r.Top),
            New SKPoint(r.Left, r.Bottom),
            New SKColor() {topColor, bottomColor},
            New Single() {0F, 1F},
            SKShaderTileMode.Clamp)

                Using p As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = shader
            }
                    canvas.DrawRoundRect(r, radius, radius, p)
                End Using
            End Using

            If outerStroke.Alpha > 0 Then
                Using outerPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                    .Color = outerStroke
                }
                    canvas.DrawRoundRect(r, radius, radius, outerPaint)
                End Using
            End If

            ' The inner stroke sits 1 px per DPI unit inside the plate, with a radius reduced by
            ' the same inset so the two curves stay parallel.
            Dim innerRect = PixelSnap.SnapRectHalf(PixelSnap.InsetAll(r, 1.0F * dpi))

            ' Skipped for transparent colours or when the inset rectangle is 2 px or less on
            ' either side.
            If innerStroke.Alpha > 0 AndAlso innerRect.Width > 2.0F AndAlso innerRect.Height > 2.0F Then
                Using innerPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(0.75F, 0.65F * dpi),
                    .Color = innerStroke
                }
                    Dim innerRadius = CornerRadii.ResolveInsetRadiusPx(radius, 1.0F * dpi)
                    canvas.DrawRoundRect(innerRect, innerRadius, innerRadius, innerPaint)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Soft and Strong select their own visual set; Premium and any unrecognised value use the
        ''' Premium set.
        ''' </summary>
        Private Shared Function ResolveTitlePlateVisual(theme As DRAVOLIOGroupBoxTitlePlateTheme,
                                                strength As GroupBoxRenderTitlePlateStrength) As GroupBoxTitlePlateVisualTheme
            Select Case strength
                Case GroupBoxRenderTitlePlateStrength.Soft
                    Return theme.Soft
                Case GroupBoxRenderTitlePlateStrength.Strong
                    Return theme.Strong
                Case Else
                    Return theme.Premium
            End Select
        End Function
        ''' <summary>
        ''' Three-stop vertical gradient with the middle stop at 56 percent. When disabled, every
        ''' stop's alpha is multiplied by the theme's clamped scale, so a scale of 0.6 turns alpha
        ''' 255 into about 153.
        ''' </summary>
        Private Shared Sub DrawPlainSurface(canvas As SKCanvas,
                                        ctx As DRAVOLIOThemeContext,
                                        r As SKRect,
                                        radius As Single,
                                        dpi As Single,
                                        enabled As Boolean)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.GroupBoxTheme Is Nothing OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

            Dim s = ctx.GroupBoxTheme.Surface
            Dim topColor = s.PlainTop
            Dim midColor = s.PlainMid
            Dim bottomColor = s.PlainBottom

            If Not enabled Then
                Dim alphaScale = Clamp01(s.PlainDisabledAlphaScale)
                topColor = ColorMath.ScaleAlpha(topColor, alphaScale)
                midColor = ColorMath.ScaleAlpha(midColor, alphaScale)
                bottomColor = ColorMath.ScaleAlpha(bottomColor, alphaScale)
            End If

            Using shader = SKShader.CreateLinearGradient(
            New SKPoint(r.Left, r.Top),
            New SKPoint(r.Left, r.Bottom),
            New SKColor() {topColor, midColor, bottomColor},
            New Single() {0F, 0.56F, 1F},
            SKShaderTileMode.Clamp)

                Using p As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill, .Shader = shader}
                    canvas.DrawRoundRect(r, radius, radius, p)
                End Using
            End Using
        End Sub

        Private Shared Sub DrawSeparator(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, baseRect As SKRect, dpi As Single, enabled As Boolean)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.GroupBoxTheme Is Nothing OrElse baseRect.Width <= 1.0F Then Return

            Dim y = PixelSnap.SnapHalf(baseRect.Top + 34.0F * dpi)
            Dim color = If(enabled,
                       ctx.GroupBoxTheme.Separator.Color,
                       ctx.GroupBoxTheme.Separator.DisabledColor)

            ' A fully transparent theme colour skips drawing instead of creating a paint that
            ' would leave nothing visible.
            If color.Alpha = 0 Then Return

            Using p As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
            .Color = color
        }
                canvas.DrawLine(baseRect.Left + 12.0F * dpi, y, baseRect.Right - 12.0F * dpi, y, p)
            End Using
        End Sub

        ''' <summary>
        ''' NaN and infinities map to 0 rather than to a bound, so a broken lift or alpha scale acts
        ''' like zero.
        ''' </summary>
        Private Shared Function Clamp01(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            If value < 0.0F Then Return 0.0F
            If value > 1.0F Then Return 1.0F
            Return value
        End Function

        ''' <summary>
        ''' Idempotent. Each painter is disposed in its own Try, so a failure in one does not stop
        ''' the others from being released, and the exception is passed to the silencer instead of
        ''' being thrown.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                _surface.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Container\GroupBox\DRAVOLIOGroupBoxRenderer.vb", 659)
            End Try
            Try
                _shadow.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Container\GroupBox\DRAVOLIOGroupBoxRenderer.vb", 665)
            End Try
            Try
                _frameBorder.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Container\GroupBox\DRAVOLIOGroupBoxRenderer.vb", 671)
            End Try
        End Sub
    End Class

End Namespace
