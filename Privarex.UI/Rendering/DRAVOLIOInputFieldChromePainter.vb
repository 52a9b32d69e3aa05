' Paints an input field's chrome on a Skia canvas: body fill, top wash, and outer, inner and
' hairline strokes, plus an interaction overlay in the live variant. Both entry points validate
' input, resolve a base rectangle and corner radius from the component contract, and pick colours
' through BuildDRAVOLIOInputFieldChromeSpec. Both then delegate painting to
' DrawInputFieldChromeCore. The flat variant ignores hover, press and focus. The full variant maps
' those flags to one interaction state and draws the shared overlay on top of the finished shell.
Imports SkiaSharp

Namespace Rendering
    Friend NotInheritable Class DRAVOLIOInputFieldChromePainter
        Implements IDisposable

        ''' <summary>
        ''' Set by Dispose; checked by both entry points and again by DrawInputFieldChromeCore.
        ''' </summary>
        Private _disposed As Boolean

#Region "Render"
        ''' <summary>
        ''' Draws a stable input field shell with no live overlay.
        ''' </summary>
        Friend Sub DrawInputFieldChromeFlat(canvas As SKCanvas,
                                            ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                            r As SKRect,
                                            dpi As Single,
                                            isDisabled As Boolean,
                                            contract As Privarex.UI.Architecture.DRAVOLIOResolvedComponentContract)
            ' The order of checks matters. A disposed painter, a missing canvas or context, or a
            ' rect of 1 pixel or less returns silently, and a null contract throws only after
            ' those checks pass.
            If Me._disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then
                Return
            End If
            If contract Is Nothing Then
                Throw New ArgumentNullException("contract")
            End If

            contract.AssertConsumable()

            dpi = Privarex.UI.General.PixelSnap.SafeDpi(dpi)

            ' Only the input theme is needed here; without it nothing is drawn.
            Dim th = ctx.InputTheme
            If th Is Nothing Then
                Return
            End If

            ' TryResolveBaseRect fills ringMetrics and baseRect; a False result leaves no usable
            ' area, so nothing is drawn.
            Dim ringMetrics As Privarex.UI.General.DRAVOLIOSurfaceInteractionRing.Metrics = Nothing
            Dim baseRect As SKRect = Nothing
            If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, ringMetrics, baseRect) Then
                Return
            End If

            Dim radius = Privarex.UI.Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(contract, baseRect, dpi)
            ' Read-only and focus are fixed to False, so this variant only ever uses the disabled
            ' or normal colours, never the read-only or focused ones.
            Dim spec = BuildDRAVOLIOInputFieldChromeSpec(th, isDisabled, False, False)
            Me.DrawInputFieldChromeCore(canvas, ctx, baseRect, radius, dpi, spec)
        End Sub
        ''' <summary>
        ''' Draws the shared input field shell.
        ''' </summary>
        Friend Sub DrawInputFieldChrome(canvas As SKCanvas,
                                ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                r As SKRect,
                                dpi As Single,
                                isHover As Boolean,
                                isPressed As Boolean,
                                hasFocus As Boolean,
                                isDisabled As Boolean,
                                contract As Privarex.UI.Architecture.DRAVOLIOResolvedComponentContract,
                                Optional isReadOnly As Boolean = False)
            If Me._disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then
                Return
            End If
            If contract Is Nothing Then
                Throw New ArgumentNullException("contract")
            End If

            contract.AssertConsumable()

            dpi = Privarex.UI.General.PixelSnap.SafeDpi(dpi)

            ' Both themes are required here: the input theme supplies the shell colours and the
            ' app theme feeds the interaction overlay.
            Dim th = ctx.InputTheme
            Dim thm = ctx.Theme
            If th Is Nothing OrElse thm Is Nothing Then Return

            ' The same four -1 arguments are passed to DrawOverlay below, so the snapped shell and
            ' the overlay are built from the same metrics request.
            Dim ringMetrics = Privarex.UI.General.DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim baseRect As SKRect = Privarex.UI.General.DRAVOLIOSurfaceInteractionRing.SnapBaseRect(r, ringMetrics)
            ' Snapping can change the rect, so the size check is repeated on the snapped result.
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return
            ' The state ignores read-only while the colour spec lets read-only override focus. A
            ' focused read-only field therefore gets read-only colours but a Focused overlay.
            Dim interactionState = ResolveInputDRAVOLIOState(isDisabled, isPressed, hasFocus, isHover)
            Dim spec = BuildDRAVOLIOInputFieldChromeSpec(th, isDisabled, isReadOnly, hasFocus)
            Dim radius = Privarex.UI.Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(contract, baseRect, dpi)
            ' The shell is painted first and the overlay after it, so the overlay sits above the
            ' fill and strokes.
            Me.DrawInputFieldChromeCore(canvas, ctx, baseRect, radius, dpi, spec)

            ' The plain Enabled state draws no overlay; the other states draw one only when the
            ' resolver enables its fill or ring.
            If interactionState <> Privarex.UI.Architecture.DRAVOLIOInteractionState.Enabled Then
                Dim overlaySpec = Privarex.UI.Architecture.DRAVOLIOInteractionResolver.Build(
                contract,
                interactionState,
                thm,
                Privarex.UI.General.DRAVOLIOVisualInteractionIntent.Normal)
                If overlaySpec.FillEnabled OrElse overlaySpec.RingEnabled Then
                    Privarex.UI.General.DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, baseRect, contract, overlaySpec, dpi, -1.0F, -1.0F, -1.0F, -1.0F)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Precedence is disabled, pressed, focused, hovered, then enabled. A field that is both
        ''' hovered and focused resolves to Focused, and a disabled field ignores all other flags.
        ''' </summary>
        Private Shared Function ResolveInputDRAVOLIOState(isDisabled As Boolean,
                                                     isPressed As Boolean,
                                                     hasFocus As Boolean,
                                                     isHover As Boolean) As Privarex.UI.Architecture.DRAVOLIOInteractionState
            If isDisabled Then
                Return Privarex.UI.Architecture.DRAVOLIOInteractionState.Disabled
            End If
            If isPressed Then
                Return Privarex.UI.Architecture.DRAVOLIOInteractionState.Pressed
            End If
            If hasFocus Then
                Return Privarex.UI.Architecture.DRAVOLIOInteractionState.Focused
            End If
            If isHover Then
                Return Privarex.UI.Architecture.DRAVOLIOInteractionState.Hovered
            End If
            Return Privarex.UI.Architecture.DRAVOLIOInteractionState.Enabled
        End Function

        ''' <summary>
        ''' Chooses colours with disabled taking precedence over read-only, and read-only over
        ''' normal; focus only changes the borders in the normal branch. The wash always comes from
        ''' the theme surface, and the hairline keeps the theme value except when disabled.
        ''' </summary>
        Private Shared Function BuildDRAVOLIOInputFieldChromeSpec(theme As Privarex.UI.Theming.IMASInputTheme,
                                                             isDisabled As Boolean,
                                                             isReadOnly As Boolean,
                                                             hasFocus As Boolean) As DRAVOLIOInputFieldChromeSpec
            If theme Is Nothing Then
                Throw New ArgumentNullException("theme")
            End If

            Dim topCol As SKColor
            Dim midCol As SKColor
            Dim botCol As SKColor
            Dim washCol As SKColor = theme.Surface.MaterialWash
            Dim borderOuter As SKColor
            Dim borderInner As SKColor = theme.Border.InnerHighlight
            Dim hairlineCol As SKColor = theme.Border.Hairline

            ' Disabled uses one colour for all three stops, so the fallback gradient is flat, and
            ' fades the inner highlight and hairline through WithAlpha.
            If isDisabled Then
                topCol = theme.States.DisabledFill.Color
                midCol = theme.States.DisabledFill.Color
                botCol = theme.States.DisabledFill.Color
                borderOuter = theme.Border.DisabledBorder
                borderInner = Privarex.UI.Values.ColorMath.WithAlpha(theme.Border.InnerHighlight, 110.0F)
                hairlineCol = Privarex.UI.Values.ColorMath.WithAlpha(theme.Border.Hairline, 90.0F)
            ElseIf isReadOnly Then
                topCol = theme.Surface.ReadOnlyTop
                midCol = theme.Surface.ReadOnlyMid
                botCol = theme.Surface.ReadOnlyBot
                borderOuter = theme.Border.ReadOnlyBorder
                borderInner = Privarex.UI.Values.ColorMath.WithAlpha(theme.Border.InnerHighlight, 150.0F)
            Else
                topCol = theme.Surface.Top
                midCol = theme.Surface.Mid
                botCol = theme.Surface.Bot
                borderOuter = theme.Border.Outer

                ' Focus blends rather than replaces: the outer border is mixed 0.34 toward the
                ' focus base and the inner highlight 0.35 toward the surface top colour.
                If hasFocus Then
                    borderOuter = Privarex.UI.Values.ColorMath.Mix(theme.Border.Outer, theme.Border.FocusBase, 0.34F)
                    borderInner = Privarex.UI.Values.ColorMath.Mix(theme.Border.InnerHighlight, theme.Surface.Top, 0.35F)
                End If
            End If

            Return New DRAVOLIOInputFieldChromeSpec With {
            .Top = topCol,
            .Mid = midCol,
            .Bot = botCol,
            .Wash = washCol,
            .BorderOuter = borderOuter,
            .BorderInner = borderInner,
            .Hairline = hairlineCol
        }
        End Function

        ''' <summary>
        ''' Paints in a fixed order: body, wash, outer stroke, inner stroke, hairline. Each later
        ''' layer lies over the earlier ones.
        ''' </summary>
        Private Sub DrawInputFieldChromeCore(canvas As SKCanvas,
                                     ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                     outer As SKRect,
                                     radius As Single,
                                     dpi As Single,
                                     spec As DRAVOLIOInputFieldChromeSpec)
            If Me._disposed OrElse canvas Is Nothing Then
                Return
            End If
            If outer.Width <= 1.0F OrElse outer.Height <= 1.0F Then
                Return
            End If

            dpi = Privarex.UI.General.PixelSnap.SafeDpi(dpi)
            radius = Privarex.UI.General.PixelSnap.SafeRadius(radius)

            ' The rounded path is used only as the fallback fill shape; the wash gets its clip
            ' from the helper below.
            Using clipPath As New SKPath()
                clipPath.AddRoundRect(outer, radius, radius, SKPathDirection.Clockwise)

                ' When the material gateway reports that it painted the body, the gradient
                ' fallback is skipped. The wash and strokes are drawn in both cases.
                If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawInputFieldMaterialBody(
                canvas,
                ctx,
                outer,
                "auto",
                dpi,
                radius,
                1.0F,
                3,
                DRAVOLIOSurfaceFrameStrength.Level3
            ) Then
                    Dim fillShader As SKShader = Nothing
                    ' The shader is released in Finally, so it is freed even if building the paint
                    ' or drawing throws; it stays Nothing if creation itself fails.
                    Try
                        fillShader = SKShader.CreateLinearGradient(
                        New SKPoint(outer.Left, outer.Top),
                        New SKPoint(outer.Left, outer.Bottom),
                        New SKColor() {spec.Top, spec.Mid, spec.Bot},
                        New Single() {0.0F, 0.48F, 1.0F},
                        SKShaderTileMode.Clamp)

                        Using pFill As New SKPaint With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = fillShader
                    }
                            canvas.DrawPath(clipPath, pFill)
                        End Using
                    Finally
                        DRAVOLIOVisualPrimitivesPainter.DisposeShader(fillShader)
                    End Try
                End If

                ' The wash rect has square corners, so it is drawn inside a rounded clip.
                DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, outer, radius, Sub()
                                                                                        DrawInputFieldWash(canvas, outer, spec.Wash)
                                                                                    End Sub)
                DrawOuterStroke(canvas, outer, radius, dpi, spec.BorderOuter)
                DrawInnerStroke(canvas, outer, radius, dpi, spec.BorderInner)
                DrawHairlineStroke(canvas, outer, radius, dpi, spec.Hairline)
            End Using
        End Sub

        Private Shared Sub DrawInputFieldWash(canvas As SKCanvas,
                                              outer As SKRect,
                                              wash As SKColor)
            ' A fully transparent wash, a missing canvas or a rect of 1 pixel or less is skipped.
            If canvas Is Nothing OrElse
               outer.Width <= 1.0F OrElse outer.Height <= 1.0F OrElse
               wash.Alpha = 0 Then
                Return
            End If

            ' The wash covers the top 68% of the field and is at least 1 unit tall. A 30-unit
            ' field gets a 20.4-unit band with its middle stop 11.22 below the top.
            Dim washRect As New SKRect(
        outer.Left,
        outer.Top,
        outer.Right,
        outer.Top + Math.Max(outer.Height * 0.68F, 1.0F))

            Dim washShader As SKShader = Nothing
            Try
                ' Alpha steps from 120 to 46 to 0, so the wash fades out completely at the band's
                ' lower edge.
                washShader = SKShader.CreateLinearGradient(
            New SKPoint(washRect.Left, washRect.Top),
            New SKPoint(washRect.Left, washRect.Bottom),
            New SKColor() {
                Values.ColorMath.WithAlpha(wash, 120.0F),
                Values.ColorMath.WithAlpha(wash, 46.0F),
                Values.ColorMath.WithAlpha(wash, 0.0F)
            },
            New Single() {0.0F, 0.55F, 1.0F},
            SKShaderTileMode.Clamp)

                Using pWash As New SKPaint With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill,
            .Shader = washShader
        }
                    canvas.DrawRect(washRect, pWash)
                End Using
            Finally
                DRAVOLIOVisualPrimitivesPainter.DisposeShader(washShader)
            End Try
        End Sub

        ''' <summary>
        ''' The outer stroke width is max(1.05 × dpi, 1): 2.1 at dpi 2 and 1 at dpi 0.5. A
        ''' transparent colour, or a stroke result without a value, draws nothing.
        ''' </summary>
        Private Shared Sub DrawOuterStroke(canvas As SKCanvas,
                                           outer As SKRect,
                                           radius As Single,
                                           dpi As Single,
                                           color As SKColor)
            If canvas Is Nothing OrElse color.Alpha = 0 Then Return

            Dim strokeInfo = DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(
        outer, radius, dpi, 0.0F, Math.Max(1.05F * dpi, 1.0F))
            If Not strokeInfo.HasValue Then Return

            Using pStroke As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = False,
        .Style = SKPaintStyle.Stroke,
        .StrokeJoin = SKStrokeJoin.Round,
        .StrokeCap = SKStrokeCap.Round,
        .StrokeWidth = strokeInfo.StrokeWidth,
        .Color = color
    }
                canvas.DrawRoundRect(strokeInfo.Rect, strokeInfo.Radius, strokeInfo.Radius, pStroke)
            End Using
        End Sub

        ''' <summary>
        ''' Differs from the outer stroke by passing 1 × dpi instead of 0 as the fourth argument,
        ''' and a width of max(1, 0.9 × dpi), which gives 1.8 at dpi 2.
        ''' </summary>
        Private Shared Sub DrawInnerStroke(canvas As SKCanvas,
                                           outer As SKRect,
                                           radius As Single,
                                           dpi As Single,
                                           color As SKColor)
            If canvas Is Nothing OrElse color.Alpha = 0 Then Return

            Dim strokeInfo = DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(
        outer, radius, dpi, 1.0F * dpi, Math.Max(1.0F, 0.9F * dpi))
            If Not strokeInfo.HasValue Then Return

            Using pStroke As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = False,
        .Style = SKPaintStyle.Stroke,
        .StrokeJoin = SKStrokeJoin.Round,
        .StrokeCap = SKStrokeCap.Round,
        .StrokeWidth = strokeInfo.StrokeWidth,
        .Color = color
    }
                canvas.DrawRoundRect(strokeInfo.Rect, strokeInfo.Radius, strokeInfo.Radius, pStroke)
            End Using
        End Sub

        ''' <summary>
        ''' The hairline width is a constant 1 whatever the DPI, with the same fourth argument of 0
        ''' as the outer stroke.
        ''' </summary>
        Private Shared Sub DrawHairlineStroke(canvas As SKCanvas,
                                              outer As SKRect,
                                              radius As Single,
                                              dpi As Single,
                                              color As SKColor)
            If canvas Is Nothing OrElse color.Alpha = 0 Then Return

            Dim strokeInfo = DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(outer, radius, dpi, 0.0F, 1.0F)
            If Not strokeInfo.HasValue Then Return

            Using pStroke As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = False,
        .Style = SKPaintStyle.Stroke,
        .StrokeJoin = SKStrokeJoin.Round,
        .StrokeCap = SKStrokeCap.Round,
        .StrokeWidth = strokeInfo.StrokeWidth,
        .Color = color
    }
                canvas.DrawRoundRect(strokeInfo.Rect, strokeInfo.Radius, strokeInfo.Radius, pStroke)
            End Using
        End Sub

#End Region

#Region "IDisposable"
        ''' <summary>
        ''' Only sets the flag; repeated calls keep it set and release nothing else.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not Me._disposed Then
                Me._disposed = True
            End If
        End Sub

#End Region

#Region "Nested"
        ''' <summary>
        ''' Colours chosen by BuildDRAVOLIOInputFieldChromeSpec: three gradient stops for the
        ''' fallback body, the wash tint, and one colour for each of the three strokes.
        ''' </summary>
        Private Structure DRAVOLIOInputFieldChromeSpec
            Friend Top As SkiaSharp.SKColor

            Friend Mid As SkiaSharp.SKColor

            Friend Bot As SkiaSharp.SKColor

            Friend Wash As SkiaSharp.SKColor

            Friend BorderOuter As SkiaSharp.SKColor

            Friend BorderInner As SkiaSharp.SKColor

            Friend Hairline As SkiaSharp.SKColor
        End Structure

#End Region

    End Class
End Namespace
