' Paints the title bar inside a panel shell's Surface. A chrome plan is resolved once from the
' theme, the style and the header, base and radius values already in the layout result. That plan
' is then passed to each step in a fixed order: background, accents, optional icon, title and
' subtitle, optional close button and optional separator. Every step reads its colors from the
' same plan, so all header pieces share one palette. No layout geometry is computed here:
' rectangles come from the result, and the painter only snaps, insets and strokes inside them,
' while the spec's header flags decide which optional steps run.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Architecture
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Rendering

    ''' <summary>
    ''' Renders the optional semantic header inside Panel Shell `Surface`.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPanelShellHeaderPainter

        ''' <summary>
        ''' Private constructor; only shared members are exposed, so the class is never
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Entry point. Missing inputs or an empty header rectangle end the call silently with
        ''' nothing drawn, while a missing contract throws. The contract check comes after those
        ''' early exits, so a panel without a header never reaches it.
        ''' </summary>
        Friend Shared Sub Draw(canvas As SKCanvas,
                               ctx As DRAVOLIOThemeContext,
                               dpi As Single,
                               style As DRAVOLIOPanelShellResolvedStyle,
                               spec As DRAVOLIOPanelShellSpec,
                               result As DRAVOLIOPanelShellResult,
                               contract As DRAVOLIOResolvedComponentContract)

            If canvas Is Nothing Then Exit Sub
            If ctx Is Nothing Then Exit Sub
            If style Is Nothing Then Exit Sub
            If style.SurfaceTheme Is Nothing Then Exit Sub
            If spec Is Nothing Then Exit Sub
            If spec.Header Is Nothing Then Exit Sub
            If result Is Nothing Then Exit Sub
            If result.HeaderRectPx.IsEmpty Then Exit Sub

            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            ' The render scope is created and its Surface/Text layer requirement applied before
            ' any paint call is made, so that check happens ahead of every drawing step below.
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOPanelShellContract)(
                NameOf(DRAVOLIOPanelShellHeaderPainter),
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Text).RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Text)

            ' dpi is sanitized once here, and that value is what every step below receives.
            dpi = PixelSnap.SafeDpi(dpi)

            Dim headerChromePlan As DRAVOLIOSurfaceHeaderChromePlan

            ' The plan is always built for the Normal visual state; hover and press on the close
            ' button are handled separately in DrawCloseButton, not through this plan.
            headerChromePlan =
                DRAVOLIOSurfaceHeaderChromePlanner.Resolve(
                    DRAVOLIOSurfaceMaterialComponentGateway.CreatePanelShellHeaderChromeContext(
                        ctx,
                        style.SurfaceTheme,
                        style.ResolvedMaterialKey,
                        result.HeaderRectPx,
                        result.BaseRectPx,
                        result.RadiusPx,
                        style.BorderStrengthLevel,
                        style.SurfaceStrengthLevel,
                        dpi,
                        style.VisualStyle,
                        DRAVOLIOSurfaceVisualState.Normal
                    )
                )

            ' Order matters because later steps paint over earlier ones: the background must come
            ' first, and the separator last so it stays visible above the text and the close
            ' overlay.
            DrawBackground(canvas, headerChromePlan, spec, result)
            DrawHeaderAccents(canvas, dpi, headerChromePlan, spec, result)

            If spec.Header.ShowIcon Then
                DrawIcon(canvas, dpi, headerChromePlan, spec, result)
            End If

            ' Runs unconditionally; DrawText makes its own checks for blank text and empty text
            ' rectangles.
            DrawText(canvas, ctx, dpi, headerChromePlan, spec, result)

            If spec.Header.ShowCloseButton Then
                DrawCloseButton(canvas, ctx, dpi, headerChromePlan, spec, result, contract)
            End If

            If spec.Header.DrawSeparator Then
                DrawSeparator(canvas, dpi, headerChromePlan, result)
            End If

        End Sub

        ''' <summary>
        ''' Delegates to the shared header chrome painter, passing the base rectangle and radius
        ''' along with the header rectangle so the fill can follow the panel's rounded corners; the
        ''' gloss flag comes straight from the spec.
        ''' </summary>
        Private Shared Sub DrawBackground(canvas As SKCanvas,
                                          plan As DRAVOLIOSurfaceHeaderChromePlan,
                                          spec As DRAVOLIOPanelShellSpec,
                                          result As DRAVOLIOPanelShellResult)

            DRAVOLIOSurfaceHeaderChromePainter.DrawBackground(
                canvas,
                result.HeaderRectPx,
                result.BaseRectPx,
                result.RadiusPx,
                plan,
                spec.Header.DrawGloss
            )

        End Sub

        ''' <summary>
        ''' Uses the same header, base and radius values as the background, so the line is placed
        ''' against the same geometry as the fill.
        ''' </summary>
        Private Shared Sub DrawSeparator(canvas As SKCanvas,
                                         dpi As Single,
                                         plan As DRAVOLIOSurfaceHeaderChromePlan,
                                         result As DRAVOLIOPanelShellResult)

            DRAVOLIOSurfaceHeaderChromePainter.DrawSeparator(
                canvas,
                result.HeaderRectPx,
                result.BaseRectPx,
                result.RadiusPx,
                dpi,
                plan
            )

        End Sub

        ''' <summary>
        ''' Draws up to three thin strokes: a light crown line near the header top, a dark seam near
        ''' its bottom and a glow rim just inside the header edge. Each is skipped when its flag is
        ''' off or its plan color is fully transparent, and the whole method returns early when all
        ''' three flags are off.
        ''' </summary>
        Private Shared Sub DrawHeaderAccents(canvas As SKCanvas,
                                            dpi As Single,
                                            plan As DRAVOLIOSurfaceHeaderChromePlan,
                                            spec As DRAVOLIOPanelShellSpec,
                                            result As DRAVOLIOPanelShellResult)

            If canvas Is Nothing Then Exit Sub
            If spec Is Nothing Then Exit Sub
            If result Is Nothing Then Exit Sub
            If spec.Header Is Nothing Then Exit Sub
            If result.HeaderRectPx.IsEmpty Then Exit Sub

            If Not spec.Header.DrawCrown AndAlso Not spec.Header.DrawSeam AndAlso Not spec.Header.DrawInnerRim Then Exit Sub

            dpi = PixelSnap.SafeDpi(dpi)

            Dim headerRectPx As SKRect =
                result.HeaderRectPx
            Dim baseRectPx As SKRect =
                result.BaseRectPx
            ' A negative radius is clamped to 0 so neither the clip nor the inner rim gets a
            ' negative corner.
            Dim radiusPx As Single =
                Math.Max(0F, result.RadiusPx)

            ' Clipping to the panel's rounded base rectangle keeps strokes that run to the
            ' header's edges from spilling past the panel's rounded corners.
            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(
                canvas,
                baseRectPx,
                radiusPx,
                Sub()

                    If spec.Header.DrawCrown Then
                        If plan.DividerLight.Alpha > 0 Then
                            ' The crown sits at least 0.75 px below the header top, growing by
                            ' 0.65 per dpi unit, and the result is snapped with a 0.5 step.
                            Dim topY As Single = PixelSnap.Snap(headerRectPx.Top + Math.Max(0.75F, dpi * 0.65F), 0.5F)
                            ' The horizontal inset keeps the crown clear of the corners. At dpi 1,
                            ' radius 10 and width 200 it is Max(4, Min(4.2, 36)) = 4.2 px per
                            ' side; at dpi 2 the 8 px floor wins.
                            Dim insetX As Single = Math.Max(4F * dpi, Math.Min(radiusPx * 0.42F, headerRectPx.Width * 0.18F))

                            ' The plan alpha is clamped into 18..86, so a plan alpha of 200 draws
                            ' at 86 and one of 5 draws at 18. Once past the Alpha > 0 gate, the
                            ' crown stays faint but is never invisible.
                            Using paint As New SKPaint With {
                                    .IsAntialias = True,
                                    .IsDither = True,
                                    .Style = SKPaintStyle.Stroke,
                                    .StrokeWidth = Math.Max(0.75F, dpi * 0.75F),
                                    .StrokeCap = SKStrokeCap.Round,
                                    .Color = ColorMath.WithAlpha(plan.DividerLight, CByte(Math.Min(86, Math.Max(18, CInt(plan.DividerLight.Alpha)))))
                                }
                                canvas.DrawLine(headerRectPx.Left + insetX, topY, headerRectPx.Right - insetX, topY, paint)
                            End Using
                        End If
                    End If

                    If spec.Header.DrawSeam Then
                        If plan.DividerDark.Alpha > 0 Then
                            ' The seam sits Max(1.25, 1.1) = 1.25 px above the header bottom at
                            ' dpi 1, so a bottom of 60 gives 58.75 before snapping.
                            Dim seamY As Single = PixelSnap.Snap(headerRectPx.Bottom - Math.Max(1.25F, dpi * 1.1F), 0.5F)

                            ' Alpha is clamped into 16..64, like the crown. Square caps let the
                            ' line reach both header edges, where the clip trims it.
                            Using paint As New SKPaint With {
                                    .IsAntialias = True,
                                    .IsDither = True,
                                    .Style = SKPaintStyle.Stroke,
                                    .StrokeWidth = Math.Max(0.65F, dpi * 0.65F),
                                    .StrokeCap = SKStrokeCap.Square,
                                    .Color = ColorMath.WithAlpha(plan.DividerDark, CByte(Math.Min(64, Math.Max(16, CInt(plan.DividerDark.Alpha)))))
                                }
                                canvas.DrawLine(headerRectPx.Left, seamY, headerRectPx.Right, seamY, paint)
                            End Using
                        End If
                    End If

                    If spec.Header.DrawInnerRim Then
                        If plan.Glow.Alpha > 0 Then
                            Dim innerRect As SKRect = headerRectPx
                            Dim innerInset As Single = Math.Max(0.75F, dpi * 0.75F)
                            ' Inflate with negative values shrinks every side by the inset. At dpi
                            ' 1 that is 0.75 px, so a 200 x 40 header gives a 198.5 x 38.5 rim
                            ' rectangle.
                            innerRect.Inflate(-innerInset, -innerInset)

                            ' A very small header can collapse after the inset, so the area check
                            ' skips the rim rather than drawing a degenerate shape.
                            If PixelSnap.HasArea(innerRect, 0.5F) Then
                                ' Glow alpha is clamped into 12..48. The corner radius is reduced
                                ' by the same inset, never below 0, so the rim follows the outer
                                ' curve.
                                Using paint As New SKPaint With {
                                        .IsAntialias = True,
                                        .IsDither = True,
                                        .Style = SKPaintStyle.Stroke,
                                        .StrokeWidth = Math.Max(0.55F, dpi * 0.55F),
                                        .StrokeJoin = SKStrokeJoin.Round,
                                        .Color = ColorMath.WithAlpha(plan.Glow, CByte(Math.Min(48, Math.Max(12, CInt(plan.Glow.Alpha)))))
                                    }
                                    canvas.DrawRoundRect(
                                        DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(
                                            innerRect,
                                            Math.Max(0F, radiusPx - innerInset)),
                                        paint)
                                End Using
                            End If
                        End If
                    End If

                End Sub)

        End Sub

        ''' <summary>
        ''' An empty icon rectangle from layout skips the icon. The spec's color override wins over
        ''' the plan's icon color, and the rectangle is snapped to half pixels before drawing.
        ''' </summary>
        Private Shared Sub DrawIcon(canvas As SKCanvas,
                                    dpi As Single,
                                    plan As DRAVOLIOSurfaceHeaderChromePlan,
                                    spec As DRAVOLIOPanelShellSpec,
                                    result As DRAVOLIOPanelShellResult)

            If result.HeaderIconRectPx.IsEmpty Then Exit Sub

            Dim resolvedIconColor As SKColor = If(spec.Header.IconColorOverride.HasValue,
                                                  spec.Header.IconColorOverride.Value,
                                                  plan.TextIcon)

            DRAVOLIOIconPainter.Draw(
                canvas,
                PixelSnap.SnapRectHalf(result.HeaderIconRectPx),
                dpi,
                spec.Header.IconKind,
                resolvedIconColor,
                spec.Header.IconStyle,
                Nothing
            )

        End Sub

        ''' <summary>
        ''' The title is drawn in the Title style and the subtitle in the Small style, each on a
        ''' single left-aligned line inside its own layout rectangle and with its own plan color.
        ''' </summary>
        Private Shared Sub DrawText(canvas As SKCanvas,
                                    ctx As DRAVOLIOThemeContext,
                                    dpi As Single,
                                    plan As DRAVOLIOSurfaceHeaderChromePlan,
                                    spec As DRAVOLIOPanelShellSpec,
                                    result As DRAVOLIOPanelShellResult)

            If ctx.Typography Is Nothing Then Exit Sub
            ' A blank title returns before the subtitle is considered, so a subtitle is never
            ' drawn without a title.
            If String.IsNullOrWhiteSpace(spec.Header.Title) Then Exit Sub
            If result.HeaderTitleRectPx.IsEmpty Then Exit Sub

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx.Typography,
                spec.Header.Title,
                result.HeaderTitleRectPx,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Title,
                plan.TextTitle,
                TypographyTextPrimitives.TextAlign.Left,
                False,
                Nothing,
                0.6F,
                CByte(18),
                CByte(0),
                0.75F,
                Nothing,
                Nothing
            )

            ' The subtitle needs both non-blank text and a non-empty rectangle from layout.
            If String.IsNullOrWhiteSpace(spec.Header.Subtitle) Then Exit Sub
            If result.HeaderSubtitleRectPx.IsEmpty Then Exit Sub

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx.Typography,
                spec.Header.Subtitle,
                result.HeaderSubtitleRectPx,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                plan.TextSubtitle,
                TypographyTextPrimitives.TextAlign.Left,
                False,
                Nothing,
                0.6F,
                CByte(18),
                CByte(0),
                0.75F,
                Nothing,
                Nothing
            )

        End Sub

        ''' <summary>
        ''' Draws the close glyph as an X inside the snapped close rectangle. When the button is
        ''' hovered or pressed, an interaction overlay is drawn beneath it first.
        ''' </summary>
        Private Shared Sub DrawCloseButton(canvas As SKCanvas,
                                           ctx As DRAVOLIOThemeContext,
                                           dpi As Single,
                                           plan As DRAVOLIOSurfaceHeaderChromePlan,
                                           spec As DRAVOLIOPanelShellSpec,
                                           result As DRAVOLIOPanelShellResult,
                                           contract As DRAVOLIOResolvedComponentContract)

            If canvas Is Nothing Then Exit Sub
            If ctx Is Nothing Then Exit Sub
            If spec Is Nothing Then Exit Sub
            If result Is Nothing Then Exit Sub

            Dim rect As SKRect =
                PixelSnap.SnapRectHalf(result.HeaderCloseRectPx)

            If rect.IsEmpty Then Exit Sub

            Dim interactionState As DRAVOLIOInteractionState =
                ResolveCloseButtonDRAVOLIOInteractionState(
                    spec.Header.ClosePressed,
                    spec.Header.CloseHover)

            ' The resting Enabled state gets no overlay, and no overlay is built without a theme;
            ' the ring painter runs only if the resolved spec turns on a fill or a ring.
            If interactionState <> DRAVOLIOInteractionState.Enabled AndAlso ctx.Theme IsNot Nothing Then
                Dim ringSpec As DRAVOLIOVisualInteractionOverlaySpec =
                    DRAVOLIOInteractionResolver.Build(
                        contract,
                        interactionState,
                        ctx.Theme,
                        DRAVOLIOVisualInteractionIntent.Normal)

                If ringSpec.FillEnabled OrElse ringSpec.RingEnabled Then
                    DRAVOLIOSurfaceInteractionRing.DrawOverlay(
                        canvas,
                        rect,
                        contract,
                        ringSpec,
                        dpi,
                        -1F,
                        -1F,
                        -1F,
                        -1F)
                End If
            End If

            ' Stroke width is at least 1.4 px and grows by 1.6 per dpi unit. The color is the
            ' title text color at alpha 210, so the glyph follows the title palette rather than
            ' the icon color.
            Using paint As SKPaint = New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.4F, 1.6F * dpi),
                .StrokeCap = SKStrokeCap.Round,
                .Color = ColorMath.WithAlpha(plan.TextTitle, 210.0F)
                }

                ' The inset keeps the X inside the button. For a 24 px button at dpi 1 it is
                ' Max(6, 7.68) = 7.68, leaving arms that span about 8.6 px; on small buttons the
                ' 6-px-per-dpi floor takes over.
                Dim inset As Single =
                    Math.Max(6F * dpi, rect.Width * 0.32F)

                ' Two diagonals, top-left to bottom-right and then top-right to bottom-left, form
                ' the cross.
                canvas.DrawLine(rect.Left + inset, rect.Top + inset, rect.Right - inset, rect.Bottom - inset, paint)
                canvas.DrawLine(rect.Right - inset, rect.Top + inset, rect.Left + inset, rect.Bottom - inset, paint)

            End Using

        End Sub

        ''' <summary>
        ''' Pressed takes precedence over hover, so a hovered and pressed button yields Pressed.
        ''' With neither flag set the result is Enabled, which DrawCloseButton treats as needing no
        ''' overlay.
        ''' </summary>
        Private Shared Function ResolveCloseButtonDRAVOLIOInteractionState(isPressed As Boolean,
                                                                      isHover As Boolean) As DRAVOLIOInteractionState

            If isPressed Then Return DRAVOLIOInteractionState.Pressed
            If isHover Then Return DRAVOLIOInteractionState.Hovered

            Return DRAVOLIOInteractionState.Enabled

        End Function

    End Class

End Namespace
