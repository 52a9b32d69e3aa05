' Paints a radio button onto a Skia canvas: a surface behind the bullet, a tinted fill and ring
' when checked, an interaction overlay for hover, press, focus and disabled states, the inner dot
' when checked, and the label beside it. Draw gets the bullet and text areas from
' RadioButtonLayoutHelper, then calls the private helpers in a fixed back-to-front order. The
' painter owns its Skia resources, and one SKPaint is reused for every filled oval, with its color
' set right before each use. Missing inputs or degenerate sizes make drawing a silent no-op. The
' exception is a missing contract, which throws once the canvas and context are present.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports SkiaSharp

Namespace Components
    Friend NotInheritable Class RadioButtonPainter
        Implements IDisposable

        ''' <summary>
        ''' Set on the first Dispose. Later Dispose calls, and any Draw call after disposal, do
        ''' nothing.
        ''' </summary>
        Private _disposed As Boolean
        Private ReadOnly _surface As New Rendering.DRAVOLIOVisualPrimitivesPainter()
        Private ReadOnly _shadow As New Rendering.DRAVOLIOShadowPainter()
        ''' <summary>
        ''' Shared by DrawValueBase and DrawDot. Each sets Color before drawing, so no call relies
        ''' on a color left by another.
        ''' </summary>
        Private ReadOnly _fill As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill
        }

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True

            ' Each resource is released in its own Try, so an exception from one is passed to the
            ' silencer and the remaining resources are still disposed.
            Try
                _surface.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\RadioButton\RadioButtonPainter.vb", 35)
            End Try

            Try
                _shadow.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\RadioButton\RadioButtonPainter.vb", 40)
            End Try

            Try
                _fill.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\RadioButton\RadioButtonPainter.vb", 45)
            End Try

        End Sub

        Friend Sub Draw(
            canvas As SKCanvas,
            ctx As Theming.DRAVOLIOThemeContext,
            boundsPx As SKRect,
            text As String,
            dpi As Single,
            isHover As Boolean,
            isPressed As Boolean,
            hasFocus As Boolean,
            isEnabled As Boolean,
            isChecked As Boolean,
            contract As DRAVOLIOResolvedComponentContract
        )
            ' The checks run in this order, so a null canvas or context returns quietly before a
            ' null contract can throw.
            If _disposed Then Exit Sub
            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub

            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Exit Sub

            ' The render scope is built and checked before anything is drawn, so if it throws, the
            ' canvas is left untouched.
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(
                Of DRAVOLIORadioButton)(
                NameOf(RadioButtonPainter),
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Border,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed,
                DRAVOLIORenderLayer.Focus
            ).RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Border,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed,
                DRAVOLIORenderLayer.Focus
            )

            ' dpi is used as a plain scale factor below, for example for the 7-unit dot diameter
            ' and the 1.25-unit value-base inset.
            dpi = General.PixelSnap.SafeDpi(dpi)

            Dim layout = RadioButtonLayoutHelper.BuildLayout(
                ctx,
                boundsPx,
                text
            )

            ' The layout can leave no usable bullet even when the overall bounds are large enough;
            ' in that case nothing is drawn, not even the label.
            If layout.BulletRect.Width <= 1.0F OrElse layout.BulletRect.Height <= 1.0F Then
                Exit Sub
            End If

            Dim th = ctx.Theme
            Dim rbTheme = ctx.RadioButtonTheme
            ' A missing theme piece also skips all drawing, including the label.
            If th Is Nothing OrElse rbTheme Is Nothing OrElse rbTheme.Text Is Nothing OrElse rbTheme.Selection Is Nothing Then Exit Sub

            Dim fTh = Theming.DRAVOLIOAppThemeContracts.Foundation(th).Surface

            _surface.DrawAcrylicSurface(
                canvas,
                ctx,
                layout.BulletRect,
                dpi,
                contract
            )

            ' The checked base is drawn before the interaction overlay, so hover and focus tints
            ' land over it, while the dot is drawn afterwards so it stays on top.
            If isChecked Then
                DrawValueBase(
                    canvas,
                    layout.BulletRect,
                    contract,
                    dpi,
                    rbTheme,
                    isEnabled
                )
            End If

            ' The flags are reduced to one state by priority, so a checked, focused button
            ' resolves to Focused.
            Dim dravolioInteractionState As DRAVOLIOInteractionState = ResolveRadioDRAVOLIOInteractionState(
                isEnabled,
                isHover,
                isPressed,
                hasFocus,
                isChecked
            )

            Dim dravolioInteraction As General.DRAVOLIOVisualInteractionOverlaySpec = DRAVOLIOInteractionResolver.Build(
                contract,
                dravolioInteractionState,
                th,
                General.DRAVOLIOVisualInteractionIntent.Normal
            )

            ' The overlay is painted only when the resolved spec turns on a fill or a ring.
            If dravolioInteraction.FillEnabled OrElse dravolioInteraction.RingEnabled Then
                General.DRAVOLIOSurfaceInteractionRing.DrawOverlay(
                    canvas,
                    layout.BulletRect,
                    contract,
                    dravolioInteraction,
                    dpi,
                    -1.0F,
                    -1.0F,
                    -1.0F,
                    -1.0F
                )
            End If

            If isChecked Then
                DrawDot(
                    canvas,
                    layout.BulletRect,
                    dpi,
                    rbTheme,
                    isEnabled,
                    isPressed
                )
            End If

            DrawLabel(
                canvas,
                ctx,
                layout.TextRect,
                dpi,
                text,
                rbTheme,
                isEnabled
            )

        End Sub

        Private Sub DrawValueBase(
            canvas As SKCanvas,
            bulletRect As SKRect,
            contract As DRAVOLIOResolvedComponentContract,
            dpi As Single,
            rbTheme As Theming.IMASRadioButtonTheme,
            isEnabled As Boolean
        )
            If canvas Is Nothing Then Exit Sub
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            If rbTheme Is Nothing OrElse rbTheme.Selection Is Nothing Then
                Exit Sub
            End If

            If bulletRect.Width <= 1.0F OrElse bulletRect.Height <= 1.0F Then
                Exit Sub
            End If

            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(
                Of DRAVOLIORadioButton)(
                NameOf(RadioButtonPainter),
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Border
            ).RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Border
            )

            ' The translucent base uses the selection fill color mixed with white at a weight of
            ' 0.14.
            Dim accent = Values.ColorMath.Mix(
                rbTheme.Selection.FillBase,
                SKColors.White,
                0.14F
            )

            ' Alpha is 52 when enabled. Disabled lowers it by 20 but never below 40, so 52 - 20 =
            ' 32 ends up as 40.
            Dim alpha As Byte = 52
            If Not isEnabled Then
                alpha = CByte(Math.Max(40, alpha - 20))
            End If

            ' The inset scales with dpi: at dpi 2, the fill oval starts 2.5 px inside the bullet
            ' on every side before snapping.
            Dim inset As Single = 1.25F * dpi
            Dim rect = General.PixelSnap.SnapRectHalf(
                General.PixelSnap.InsetAll(bulletRect, inset)
            )

            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then
                Exit Sub
            End If

            _fill.Color = accent.WithAlpha(alpha)
            canvas.DrawOval(rect, _fill)

            Dim ringCol = Values.ColorMath.Mix(
                rbTheme.Selection.RingBase,
                SKColors.White,
                0.08F
            )

            ' This ring-only spec draws no fill. Its ring uses the ring base color mixed with
            ' white at 0.08, with alpha 88, and is inset a further 1 px per dpi unit.
            Dim ringOverlaySpec = New General.DRAVOLIOVisualInteractionOverlaySpec With {
                .FillEnabled = False,
                .RingEnabled = True,
                .Fill = SKColors.Transparent,
                .Ring = ringCol.WithAlpha(88),
                .FillBlendMode = SKBlendMode.SrcOver,
                .ExtraFillInsetPx = 0.0F,
                .ExtraRingInsetPx = 1.0F * dpi,
                .Shape = General.DRAVOLIOVisualInteractionOverlayShape.Closed
            }

            ' The ring is drawn against the full bullet rectangle, not the inset one used for the
            ' fill.
            General.DRAVOLIOSurfaceInteractionRing.DrawOverlay(
                canvas,
                bulletRect,
                contract,
                ringOverlaySpec,
                dpi,
                0.0F,
                0.0F,
                1.0F,
                1.0F)

        End Sub

        Private Sub DrawDot(
            canvas As SKCanvas,
            bulletRect As SKRect,
            dpi As Single,
            rbTheme As Theming.IMASRadioButtonTheme,
            isEnabled As Boolean,
            isPressed As Boolean
        )
            If canvas Is Nothing Then Exit Sub
            If rbTheme Is Nothing OrElse rbTheme.Selection Is Nothing Then Exit Sub
            If bulletRect.Width <= 1.0F OrElse bulletRect.Height <= 1.0F Then Exit Sub

            Dim accent = rbTheme.Selection.DotColor
            ' Disabled dots replace the alpha with 120 instead of changing the color.
            If Not isEnabled Then
                accent = accent.WithAlpha(120)
            End If

            ' Pressing shrinks the dot; see ResolvePremiumDotRect for the numbers.
            Dim dotRect = ResolvePremiumDotRect(bulletRect, dpi, isPressed)
            If dotRect.Width <= 1.0F OrElse dotRect.Height <= 1.0F Then Exit Sub

            _fill.Color = accent
            canvas.DrawOval(dotRect, _fill)

            ' The highlight is an oval 0.38 times the dot's shorter side, placed 20% in from the
            ' left and 18% down from the top. For a 10.5 px dot it is about 4 px wide.
            Dim hlSize = Math.Min(dotRect.Width, dotRect.Height) * 0.38F
            Dim hl = New SKRect(
                dotRect.Left + dotRect.Width * 0.2F,
                dotRect.Top + dotRect.Height * 0.18F,
                dotRect.Left + dotRect.Width * 0.2F + hlSize,
                dotRect.Top + dotRect.Height * 0.18F + hlSize
            )

            hl = SnapRectHalfLocal(hl)

            Dim soft = Values.ColorMath.Mix(
                accent,
                SKColors.White,
                0.35F
            )

            ' The highlight's alpha is capped at 110 and follows the dot's alpha when that is
            ' lower, so a disabled dot at 120 still gets 110.
            _fill.Color = soft.WithAlpha(
                CByte(Math.Min(110, CInt(accent.Alpha)))
            )

            canvas.DrawOval(hl, _fill)

        End Sub

        Private Shared Function ResolvePremiumDotRect(
            bulletRect As SKRect,
            dpi As Single,
            isPressed As Boolean
        ) As SKRect
            If bulletRect.Width <= 1.0F OrElse bulletRect.Height <= 1.0F Then Return SKRect.Empty

            ' The diameter depends only on dpi, not on the bullet size: at dpi 1.5 it is 10.5 px,
            ' or about 9.87 px while pressed, centered on the bullet.
            Dim diameter = 7.0F * dpi
            If isPressed Then diameter *= 0.94F

            Return SnapRectHalfLocal(
                New SKRect(
                    bulletRect.MidX - diameter * 0.5F,
                    bulletRect.MidY - diameter * 0.5F,
                    bulletRect.MidX + diameter * 0.5F,
                    bulletRect.MidY + diameter * 0.5F
                )
            )
        End Function

        ''' <summary>
        ''' Rounds each edge to the nearest 0.5 px using Math.Round's default round-to-even rule on
        ''' ties, so 10.25 snaps to 10.0 and 10.75 to 11.0.
        ''' </summary>
        Private Shared Function SnapRectHalfLocal(r As SKRect) As SKRect
            Return New SKRect(
                CSng(System.Math.Round(r.Left / 0.5F) * 0.5),
                CSng(System.Math.Round(r.Top / 0.5F) * 0.5),
                CSng(System.Math.Round(r.Right / 0.5F) * 0.5),
                CSng(System.Math.Round(r.Bottom / 0.5F) * 0.5)
            )
        End Function

        Private Sub DrawLabel(
            canvas As SKCanvas,
            ctx As Theming.DRAVOLIOThemeContext,
            textRect As SKRect,
            dpi As Single,
            text As String,
            rbTheme As Theming.IMASRadioButtonTheme,
            isEnabled As Boolean
        )
            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            If textRect.Width <= 1.0F OrElse textRect.Height <= 1.0F Then Exit Sub
            ' An empty label is skipped. Disabled buttons use the theme's disabled text color.
            If String.IsNullOrEmpty(text) Then Exit Sub

            If rbTheme Is Nothing OrElse rbTheme.Text Is Nothing Then Exit Sub
            Dim col = If(isEnabled, rbTheme.Text.Normal, rbTheme.Text.Disabled)

            Values.TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                text,
                textRect,
                dpi,
                Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                col,
                Values.TypographyTextPrimitives.TextAlign.Left,
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing
            )

        End Sub

        Private Shared Function ResolveRadioDRAVOLIOInteractionState(
            isEnabled As Boolean,
            isHover As Boolean,
            isPressed As Boolean,
            hasFocus As Boolean,
            isChecked As Boolean
        ) As DRAVOLIOInteractionState
            ' Checked in priority order: disabled, then pressed, focused, hovered and checked. A
            ' checked button that is also hovered reports Hovered, and Enabled is returned only
            ' when none of these apply.
            If Not isEnabled Then Return DRAVOLIOInteractionState.Disabled
            If isPressed Then Return DRAVOLIOInteractionState.Pressed
            If hasFocus Then Return DRAVOLIOInteractionState.Focused
            If isHover Then Return DRAVOLIOInteractionState.Hovered
            If isChecked Then Return DRAVOLIOInteractionState.Checked
            Return DRAVOLIOInteractionState.Enabled
        End Function

    End Class

End Namespace
