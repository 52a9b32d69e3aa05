' Paints a message box from a layout that has already been computed: the panel shell, an optional
' company icon, scrollable message and detail text, an optional checkbox and the button row.
' Render draws these in that order, so later parts paint over earlier ones. Geometry comes only
' from MessageBoxLayoutResult, and the request and interaction state supply content, scroll
' offset, hover and pressed flags and checked state. DrawButtons resizes the caller's ButtonStates
' list in place so that it matches the current button count. The button renderer and checkbox
' painter are owned per instance, and the component contracts are resolved once and shared by all
' instances.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming
Imports Privarex.UI.General
Imports Privarex.UI.Values

Namespace Rendering

    Friend NotInheritable Class MessageBoxRenderer
        Implements IDisposable

        Private ReadOnly _buttonRenderer As DRAVOLIOButtonRenderer
        Private ReadOnly _checkBoxPainter As CheckBoxPainter

        ''' <summary>
        ''' Resolved on first button draw and then shared by every instance; with the default Lazy
        ''' mode, an exception thrown by the factory is cached and rethrown on every later access.
        ''' </summary>
        Private Shared ReadOnly _buttonContractLazy As New Lazy(Of DRAVOLIOResolvedComponentContract)(
        Function()
            Return DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOButton))
        End Function)

        ''' <summary>
        ''' Same single-resolution rule as the button contract, used for every checkbox draw.
        ''' </summary>
        Private Shared ReadOnly _checkBoxContractLazy As New Lazy(Of DRAVOLIOResolvedComponentContract)(
        Function()
            Return DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCheckBox))
        End Function)

        Private _disposed As Boolean

        Friend Sub New()
            _buttonRenderer = New DRAVOLIOButtonRenderer()
            _checkBoxPainter = New CheckBoxPainter()
        End Sub

        '==========================================================
        ' PUBLIC ENTRY
        '==========================================================

        Friend Sub Render(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            panelRectPx As SKRect,
            request As MessageBoxRequest,
            state As MessageBoxInteractionState,
            layout As MessageBoxLayoutResult
        )

            ' Missing canvas, theme, typography, panel area or layout skips the whole frame. A
            ' missing request or state is replaced by a default one, so the box still draws with
            ' empty content.
            If _disposed Then Return
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If ctx.Typography Is Nothing Then Return
            If panelRectPx.IsEmpty Then Return
            If panelRectPx.Width <= 0F OrElse panelRectPx.Height <= 0F Then Return
            If layout Is Nothing Then Return

            If request Is Nothing Then
                request = New MessageBoxRequest()
            End If

            If state Is Nothing Then
                state = New MessageBoxInteractionState()
            End If

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            panelRectPx = PixelSnap.SnapRectHalf(panelRectPx)

            ' A request-supplied metrics override replaces the defaults entirely; the metrics are
            ' used here only for the height of the scroll fades.
            Dim metrics As MessageBoxMetrics = If(request.MetricsOverride, MessageBoxMetricsDefaults.Create())
            Dim panelSpec As DRAVOLIOPanelShellSpec = MessageBoxShellAdapter.CreateSpec(panelRectPx, request, state)
            ' The shell is drawn first because the icon, text, checkbox and buttons are all
            ' painted on top of it.
            DRAVOLIOPanelShellRenderer.Draw(canvas, ctx, dpi, panelSpec)

            DrawCompanyIcon(
                canvas,
                ctx,
                layout.CompanyIconRect,
                dpi,
                request
            )

            DrawContent(
                canvas,
                ctx,
                layout,
                dpi,
                state,
                metrics
            )

            DrawCheckBox(
                canvas,
                ctx,
                layout,
                dpi,
                request,
                state
            )

            DrawButtons(
                canvas,
                ctx,
                layout,
                dpi,
                request,
                state
            )

        End Sub

        '==========================================================
        ' THEME
        '==========================================================

        Private Shared Function ResolveSurfaceTheme(ctx As DRAVOLIOThemeContext) As DRAVOLIOSurfaceThemeProfile
            ' Callers treat Nothing as "skip this part", so a missing theme silently omits the
            ' icon fallback, the content and the fades.
            If ctx Is Nothing Then
                Return Nothing
            End If
            Return DRAVOLIOSurfaceThemeProfileResolver.Resolve(ctx)
        End Function


        '==========================================================
        ' COMPANY ICON
        '==========================================================

        Private Shared Sub DrawCompanyIcon(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            companyIconRect As SKRect,
            dpi As Single,
            request As MessageBoxRequest
        )
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If companyIconRect.IsEmpty Then Return
            If request Is Nothing Then Return
            If request.CompanyIcon Is Nothing Then Return

            Dim iconSpec As MessageBoxCompanyIconSpec = request.CompanyIcon
            Dim rectPx As SKRect = PixelSnap.SnapRectHalf(companyIconRect)

            If rectPx.IsEmpty OrElse rectPx.Width <= 0F OrElse rectPx.Height <= 0F Then
                Return
            End If

            ' ShowImage with no image falls through both branches and draws nothing; the image is
            ' stretched to the snapped rectangle.
            If iconSpec.Mode = MessageBoxCompanyIconMode.ShowImage AndAlso iconSpec.Image IsNot Nothing Then
                canvas.DrawImage(iconSpec.Image, rectPx)
                Return
            End If

            If iconSpec.Mode = MessageBoxCompanyIconMode.ShowFallback Then
                Dim theme As DRAVOLIOSurfaceThemeProfile = ResolveSurfaceTheme(ctx)
                If theme Is Nothing Then Return

                ' Only the first character of the trimmed text is shown, upper-cased invariantly;
                ' for example, " north " is drawn as "N".
                Dim fallbackText As String = If(iconSpec.FallbackText, String.Empty).Trim()
                If fallbackText.Length = 0 Then Return

                Dim accentColor2 As SKColor = theme.Chrome.TextTitle
                ' Fill and ring both derive from the title text colour, with the ring more opaque
                ' (92) than the fill (28), so the circle reads as a tinted disc with a firmer
                ' outline.
                Dim fillColor As SKColor = ColorMath.WithAlpha(accentColor2, 28.0F)
                Dim ringColor As SKColor = ColorMath.WithAlpha(accentColor2, 92.0F)

                Using fillPaint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Color = fillColor
                    }
                    canvas.DrawOval(rectPx, fillPaint)
                End Using

                ' The ring scales with DPI but never drops below 1 px; at dpi 2 it is 2.2 px wide.
                Using ringPaint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Stroke,
                        .StrokeWidth = Math.Max(1.0F, 1.1F * dpi),
                        .Color = ringColor
                    }
                    canvas.DrawOval(rectPx, ringPaint)
                End Using

                ' Without typography the circle is still drawn, just without the initial.
                If ctx.Typography IsNot Nothing Then
                    Dim initialText As String = fallbackText.Substring(0, 1).ToUpperInvariant()

                    TypographyTextPrimitives.DrawSingleLineText(
                        canvas,
                        ctx.Typography,
                        initialText,
                        rectPx,
                        dpi,
                        DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                        theme.Chrome.TextTitle,
                        TypographyTextPrimitives.TextAlign.Center,
                        False,
                        Nothing,
                        0.6F,
                        CByte(18),
                        CByte(0),
                        0.75F,
                        Nothing,
                        Nothing
                    )
                End If

                Return
            End If

        End Sub

        '==========================================================
        ' CONTENT
        '==========================================================

        Private Shared Sub DrawContent(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            layout As MessageBoxLayoutResult,
            dpi As Single,
            state As MessageBoxInteractionState,
            metrics As MessageBoxMetrics
        )

            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If layout Is Nothing Then Return
            If ctx.Typography Is Nothing Then Return
            If layout.ContentViewportRect.IsEmpty Then Return

            Dim theme As DRAVOLIOSurfaceThemeProfile = ResolveSurfaceTheme(ctx)
            If theme Is Nothing Then Return

            Dim viewportRectPx As SKRect = PixelSnap.SnapRectHalf(layout.ContentViewportRect)
            If viewportRectPx.IsEmpty OrElse viewportRectPx.Width <= 0F OrElse viewportRectPx.Height <= 0F Then Return

            ' Missing state means no scroll. The offset is clamped to 0..MaxContentScrollOffsetY,
            ' so 500 with a maximum of 320 becomes 320, and a negative or zero maximum forces 0.
            Dim scrollY As Single = 0F
            If state IsNot Nothing Then
                scrollY = state.ContentScrollOffsetY
            End If

            scrollY = Math.Max(0F, Math.Min(scrollY, layout.MaxContentScrollOffsetY))

            ' Save/Restore in Try/Finally guarantees the viewport clip is removed even if text
            ' drawing throws, so the checkbox and buttons drawn later are not clipped.
            canvas.Save()
            Try
                canvas.ClipRect(viewportRectPx, SKClipOperation.Intersect, antialias:=False)

                If Not layout.MessageRect.IsEmpty AndAlso layout.MessageLines IsNot Nothing AndAlso layout.MessageLines.Count > 0 Then
                    Dim bodyPaint As SKPaint = ctx.Typography.GetPaint(
                        DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                        theme.Chrome.TextTitle
                    )
                    If bodyPaint IsNot Nothing Then
                        ' Scrolling is applied by shifting the text rectangle up by the offset;
                        ' the clip hides lines that move outside the viewport.
                        DrawParagraphLines(
                            canvas,
                            OffsetRect(layout.MessageRect, 0F, -scrollY),
                            layout.MessageLines,
                            bodyPaint,
                            1.35F * dpi
                        )
                    End If
                End If

                If Not layout.DetailRect.IsEmpty AndAlso layout.DetailLines IsNot Nothing AndAlso layout.DetailLines.Count > 0 Then
                    Dim detailPaint As SKPaint = ctx.Typography.GetPaint(
                        DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                        theme.Chrome.TextDetail
                    )
                    If detailPaint IsNot Nothing Then
                        ' Detail text uses the smaller style, the detail colour and slightly
                        ' tighter leading than the message body.
                        DrawParagraphLines(
                            canvas,
                            OffsetRect(layout.DetailRect, 0F, -scrollY),
                            layout.DetailLines,
                            detailPaint,
                            1.28F * dpi
                        )
                    End If
                End If
            Finally
                canvas.Restore()
            End Try

            ' The fades are drawn after the clip is restored, but their rectangles are limited to
            ' the viewport by construction.
            DrawContentScrollFades(
                canvas,
                ctx,
                viewportRectPx,
                scrollY,
                layout.MaxContentScrollOffsetY,
                dpi,
                metrics
            )
        End Sub

        ''' <summary>
        ''' Draws each line at a fixed step with no wrapping and no bottom limit; overflow is left
        ''' to the caller's clip. A null entry still uses one line of height.
        ''' </summary>
        Private Shared Sub DrawParagraphLines(
            canvas As SKCanvas,
            rect As SKRect,
            lines As List(Of String),
            paint As SKPaint,
            extraLeading As Single
        )

            If canvas Is Nothing Then Return
            If rect.IsEmpty Then Return
            If paint Is Nothing Then Return
            If lines Is Nothing OrElse lines.Count = 0 Then Return

            Dim metricsData As SKFontMetrics = paint.FontMetrics
            ' Skia's ascent is negative, so with ascent -12, descent 3 and leading 2.7 (1.35 at
            ' dpi 2) each line advances 17.7 px.
            Dim lineHeight As Single = (metricsData.Descent - metricsData.Ascent) + extraLeading
            ' Subtracting the negative ascent puts the first baseline so that the tallest glyphs
            ' start at the rectangle's top edge.
            Dim y As Single = rect.Top - metricsData.Ascent

            For Each lineText As String In lines
                canvas.DrawText(
                    If(lineText, String.Empty),
                    rect.Left,
                    y,
                    paint
                )
                y += lineHeight
            Next
        End Sub

        Private Shared Function OffsetRect(r As SKRect, dx As Single, dy As Single) As SKRect
            Return New SKRect(
                r.Left + dx,
                r.Top + dy,
                r.Right + dx,
                r.Bottom + dy
            )
        End Function

        Private Shared Sub DrawContentScrollFades(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            viewport As SKRect,
            scrollY As Single,
            maxScrollY As Single,
            dpi As Single,
            metrics As MessageBoxMetrics
        )

            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If viewport.IsEmpty Then Return
            ' Content that cannot scroll (a maximum of 0.5 px or less) gets no fades.
            If maxScrollY <= 0.5F Then Return

            If metrics Is Nothing Then
                metrics = MessageBoxMetricsDefaults.Create()
            End If

            Dim theme = ResolveSurfaceTheme(ctx)
            If theme Is Nothing Then
                Return
            End If

            ' Fade height is the metrics value in DIPs scaled by DPI, with a floor of 4 DIPs; at
            ' dpi 1.5 with a 16 DIP setting it is 24 px.
            Dim fadeHeight As Single = Math.Max(4.0F * dpi, metrics.ContentScrollFadeHeightDip * dpi)
            ' The fade colour is the theme's mid material tone at alpha 170, blending out to
            ' transparent so the text appears to dissolve into the panel.
            Dim fadeTopColor As SKColor = ColorMath.WithAlpha(theme.Material.Mid, 170.0F)
            Dim fadeBottomColor As SKColor = SKColors.Transparent

            ' The top fade appears only once the content has scrolled down more than half a pixel,
            ' signalling hidden text above.
            If scrollY > 0.5F Then
                Dim topRect As New SKRect(
                viewport.Left,
                viewport.Top,
                viewport.Right,
                Math.Min(viewport.Bottom, viewport.Top + fadeHeight)
            )

                Using topGradient As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(topRect.Left, topRect.Top),
                New SKPoint(topRect.Left, topRect.Bottom),
                New SKColor() {fadeTopColor, fadeBottomColor},
                New Single() {0.0F, 1.0F},
                SKShaderTileMode.Clamp
            )

                    Using topPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = topGradient
                }
                        canvas.DrawRect(topRect, topPaint)
                    End Using
                End Using
            End If

            ' The bottom fade appears while more than half a pixel of scroll remains, and its
            ' gradient runs the other way so the opaque end sits at the viewport's bottom edge.
            If scrollY < (maxScrollY - 0.5F) Then
                ' Top is clamped to the viewport top so a fade taller than the viewport does not
                ' extend above it.
                Dim bottomRect As New SKRect(
                viewport.Left,
                Math.Max(viewport.Top, viewport.Bottom - fadeHeight),
                viewport.Right,
                viewport.Bottom
            )

                Using bottomGradient As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(bottomRect.Left, bottomRect.Top),
                New SKPoint(bottomRect.Left, bottomRect.Bottom),
                New SKColor() {fadeBottomColor, fadeTopColor},
                New Single() {0.0F, 1.0F},
                SKShaderTileMode.Clamp
            )

                    Using bottomPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = bottomGradient
                }
                        canvas.DrawRect(bottomRect, bottomPaint)
                    End Using
                End Using
            End If

        End Sub


        '==========================================================
        ' CHECKBOX
        '==========================================================

        Private Sub DrawCheckBox(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            layout As MessageBoxLayoutResult,
            dpi As Single,
            request As MessageBoxRequest,
            state As MessageBoxInteractionState
        )

            If _disposed Then Return
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If layout Is Nothing Then Return
            If request Is Nothing Then Return
            If Not request.ShowCheckBox Then Return
            If layout.CheckBoxRowRect.IsEmpty Then Return

            ' Without state the checkbox draws in its resting look; the checked value always comes
            ' from the request, not from the interaction state.
            Dim checkBoxHover As Boolean = If(state IsNot Nothing, state.CheckBoxHover, False)
            Dim checkBoxPressed As Boolean = If(state IsNot Nothing, state.CheckBoxPressed, False)

            _checkBoxPainter.Draw(
                canvas,
                ctx,
                layout.CheckBoxRowRect,
                If(request.CheckBoxText, String.Empty),
                dpi,
                checkBoxHover,
                checkBoxPressed,
                False,
                True,
                request.CheckBoxChecked,
                _checkBoxContractLazy.Value
            )
        End Sub

        '==========================================================
        ' BUTTONS
        '==========================================================

        Private Sub DrawButtons(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            layout As MessageBoxLayoutResult,
            dpi As Single,
            request As MessageBoxRequest,
            state As MessageBoxInteractionState
        )

            If _disposed Then Return
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If layout Is Nothing Then Return
            If ctx.ButtonTheme Is Nothing Then Return

            ' Buttons are drawn only when the layout produced exactly one rectangle per button;
            ' any mismatch skips the whole row rather than pairing rectangles and specs wrongly.
            Dim buttons As IReadOnlyList(Of DRAVOLIOButtonSpec) = MessageBoxLayoutEngine.GetSafeButtons(request)
            If buttons Is Nothing OrElse buttons.Count = 0 Then Return
            If layout.ButtonRects Is Nothing OrElse layout.ButtonRects.Count <> buttons.Count Then Return
            If state Is Nothing Then Return

            ' Grows or trims the caller's state list to the button count before it is indexed
            ' below, so state.ButtonStates(i) is in range for every button.
            EnsureButtonStatesCapacity(state, buttons)

            Dim buttonStates As New List(Of DRAVOLIOButtonState)(buttons.Count)

            For i As Integer = 0 To buttons.Count - 1
                Dim buttonSpec As DRAVOLIOButtonSpec = buttons(i)
                Dim stateSlot As DRAVOLIOButtonState = state.ButtonStates(i)
                ' The enabled flag is refreshed from the spec on every render, so a spec toggled
                ' between frames is reflected even in an existing slot; a null spec is shown
                ' disabled.
                stateSlot.IsEnabled = (buttonSpec IsNot Nothing AndAlso buttonSpec.IsEnabled)
                buttonStates.Add(stateSlot)
            Next

            _buttonRenderer.RenderMany(
                canvas,
                ctx,
                layout.ButtonRects,
                dpi,
                buttons,
                buttonStates,
                _buttonContractLazy.Value,
                Nothing,
                Nothing
            )

        End Sub

        ''' <summary>
        ''' Keeps existing slots by index and only adds or removes at the end. With one slot and
        ''' three buttons, defaults are created for indexes 1 and 2 using each spec's enabled flag;
        ''' with four slots and two buttons, indexes 3 and then 2 are removed.
        ''' </summary>
        Private Shared Sub EnsureButtonStatesCapacity(
            state As MessageBoxInteractionState,
            buttons As IReadOnlyList(Of DRAVOLIOButtonSpec)
        )

            If state Is Nothing Then Return

            Dim targetCount As Integer = If(buttons Is Nothing, 0, buttons.Count)

            ' A missing list is created with capacity for the target count, and the loop below
            ' then fills it.
            If state.ButtonStates Is Nothing Then
                state.ButtonStates = New List(Of DRAVOLIOButtonState)(targetCount)
            End If

            While state.ButtonStates.Count < targetCount
                Dim spec As DRAVOLIOButtonSpec = buttons(state.ButtonStates.Count)
                Dim enabled As Boolean = (spec IsNot Nothing AndAlso spec.IsEnabled)
                state.ButtonStates.Add(DRAVOLIOButtonState.CreateDefault(enabled))
            End While

            While state.ButtonStates.Count > targetCount
                state.ButtonStates.RemoveAt(state.ButtonStates.Count - 1)
            End While

        End Sub

        ''' <summary>
        ''' Only the first call does anything. Each owned painter is disposed in its own Try, so a
        ''' failure disposing the button renderer still lets the checkbox painter be released.
        ''' Failures are reported to the exception silencer instead of propagating.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                _buttonRenderer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "MessageBox.Renderer.ButtonRendererDispose", NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\MessageBox\Rendering\MessageBoxRenderer.vb", 525)
            End Try

            Try
                _checkBoxPainter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "MessageBox.Renderer.CheckBoxPainterDispose", NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\MessageBox\Rendering\MessageBoxRenderer.vb", 531)
            End Try
        End Sub
    End Class

End Namespace
