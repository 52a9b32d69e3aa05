' Draws a toggle switch onto an SKCanvas using the rectangles from ToggleSwitchLayoutHelper. The
' order is a gradient pill track, an interaction overlay on the track, an oval thumb with a white
' highlight, and then the label. Draw is the entry point: it checks its inputs, opens a render
' scope for the component's layers, and returns without drawing when the layout or theme parts are
' missing. Two SKPaint instances are owned and shared by every drawing helper, so each helper sets
' the shader, colour and stroke width it relies on. Dispose releases the shadow painter and both
' paints, after which Draw does nothing.
Imports System
Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Rendering
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Architecture

Namespace Components
''' <summary>
''' Paints the toggle visuals. Redraw authority remains in Paint-on-Paint rendering.
''' </summary>
Friend NotInheritable Class ToggleSwitchPainter
    Implements IDisposable

    ''' <summary>
    ''' Set once by Dispose; Draw checks it first and returns immediately when it is set.
    ''' </summary>
    Private _disposed As Boolean
    ''' <summary>
    ''' Owned by this painter and released in Dispose.
    ''' </summary>
    Private ReadOnly _shadow As New DRAVOLIOShadowPainter

    ' Object reuse: avoid per-call SKPaint allocations.
    Private ReadOnly _fill As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill
            }

    ''' <summary>
    ''' Shared stroke paint for the 1-pixel borders of the track and the thumb.
    ''' </summary>
    Private ReadOnly _stroke As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke
            }

    ''' <summary>
    ''' Calling this a second time does nothing. Each resource is released in its own Try, so a
    ''' failure on one still lets the others be released. Exceptions go to the silencer rather than
    ''' propagating.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True

        Try
            _shadow.Dispose()
        Catch ex As Exception

            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\ToggleSwitch\ToggleSwitchPainter.vb", 43)
        End Try

        Try
            _fill.Dispose()
        Catch ex As Exception

            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\ToggleSwitch\ToggleSwitchPainter.vb", 48)
        End Try

        Try
            _stroke.Dispose()
        Catch ex As Exception

            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\ToggleSwitch\ToggleSwitchPainter.vb", 53)
        End Try
    End Sub

    ''' <summary>
    ''' Drawing order matters: the overlay goes over the track but under the thumb, and the label is
    ''' drawn last. selectionProgress is passed straight to the layout, so -1 makes the thumb follow
    ''' isChecked.
    ''' </summary>
    Friend Sub Draw(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal boundsPx As SKRect, ByVal text As String, ByVal dpi As Single, ByVal isHover As Boolean, ByVal isPressed As Boolean, ByVal hasFocus As Boolean, ByVal isEnabled As Boolean, ByVal isChecked As Boolean, ByVal contract As DRAVOLIOResolvedComponentContract, Optional ByVal selectionProgress As Single = -1.0F)
        ' A disposed painter or a missing canvas or context silently draws nothing, whereas a
        ' missing contract is treated as a caller error.
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

        If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

        ' Opens a render scope for the toggle component with the contract and layer list. It then
        ' calls RequireAnyLayer with the same layers, before any drawing happens.
        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOToggleSwitch)("ToggleSwitchPainter",
                                                                         contract,
                                                                         DRAVOLIORenderLayer.Surface,
                                                                         DRAVOLIORenderLayer.Shadow,
                                                                         DRAVOLIORenderLayer.Text,
                                                                         DRAVOLIORenderLayer.Border,
                                                                         DRAVOLIORenderLayer.Hover,
                                                                         DRAVOLIORenderLayer.Pressed,
                                                                         DRAVOLIORenderLayer.Focus).RequireAnyLayer(DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Border,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed,
                DRAVOLIORenderLayer.Focus)

        ' This sanitised DPI drives the overlay and the label. The layout reads its own DPI from
        ' the context instead.
        dpi = PixelSnap.SafeDpi(dpi)

        Dim layout As ToggleSwitchLayoutHelper.LayoutInfo = ToggleSwitchLayoutHelper.BuildLayout(ctx, boundsPx, text, isPressed, isChecked, selectionProgress)
        ' A track or thumb of one pixel or less has nothing worth drawing.
        If layout.TrackRect.Width <= 1.0F OrElse layout.TrackRect.Height <= 1.0F Then Return
        If layout.ThumbRect.Width <= 1.0F OrElse layout.ThumbRect.Height <= 1.0F Then Return

        Dim theme As IMASAppTheme = ctx.Theme
        Dim tsTheme As IMASToggleSwitchTheme = ctx.ToggleSwitchTheme
        If theme Is Nothing OrElse tsTheme Is Nothing Then Return
        ' All three theme groups are read unconditionally by the helpers, so missing any of them
        ' skips the whole draw.
        If tsTheme.Track Is Nothing OrElse tsTheme.Thumb Is Nothing OrElse tsTheme.Text Is Nothing Then Return

        ' Track / Thumb
        DrawTrack(canvas, layout.TrackRect, tsTheme, isEnabled, isChecked)
        Dim interactionState As DRAVOLIOInteractionState = ResolveSwitchDRAVOLIOInteractionState(isEnabled, isHover, isPressed, hasFocus, isChecked)
        Dim interaction As DRAVOLIOVisualInteractionOverlaySpec = DRAVOLIOInteractionResolver.Build(contract, interactionState, theme, DRAVOLIOVisualInteractionIntent.Normal)
        ' The overlay is drawn only when the resolved spec enables a fill or a ring, and it covers
        ' only the track rectangle.
        If interaction.FillEnabled OrElse interaction.RingEnabled Then DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, layout.TrackRect, contract, interaction, dpi)
        DrawThumb(canvas, layout.ThumbRect, tsTheme, isEnabled, isChecked)

        ' Label
        DrawLabel(canvas, ctx, layout.TextRect, dpi, text, tsTheme, isEnabled)
    End Sub

    ''' <summary>
    ''' Disabled takes precedence over checked when choosing colours. The fill is a vertical
    ''' gradient from the top colour to the bottom colour, followed by a 1-pixel border.
    ''' </summary>
    Private Sub DrawTrack(ByVal canvas As SKCanvas, ByVal trackRect As SKRect, ByVal tsTheme As IMASToggleSwitchTheme, ByVal isEnabled As Boolean, ByVal isChecked As Boolean)
        If canvas Is Nothing OrElse trackRect.Width <= 1.0F OrElse trackRect.Height <= 1.0F Then Return

        Dim fillTop As SKColor
        Dim fillBottom As SKColor
        Dim border As SKColor
        If Not isEnabled Then
            fillTop = tsTheme.Track.DisabledTop
            fillBottom = tsTheme.Track.DisabledBottom
            border = tsTheme.Track.DisabledBorder
        ElseIf isChecked Then
            fillTop = tsTheme.Track.OnTop
            fillBottom = tsTheme.Track.OnBottom
            border = tsTheme.Track.OnBorder
        Else
            fillTop = tsTheme.Track.OffTop
            fillBottom = tsTheme.Track.OffBottom
            border = tsTheme.Track.OffBorder
        End If
        Using shader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(trackRect.Left, trackRect.Top),
                    New SKPoint(trackRect.Left, trackRect.Bottom),
                    New SKColor() {fillTop, fillBottom},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)
            Try
                ' Opaque white keeps the paint's alpha at full, so the gradient colours are not
                ' faded.
                _fill.Color = SKColors.White
                _fill.Shader = shader
                ' A corner radius of half the height gives a pill shape; a 20 px track uses a
                ' radius of 10.
                canvas.DrawRoundRect(trackRect, trackRect.Height * 0.5F, trackRect.Height * 0.5F, _fill)
            Finally
                ' Clearing the shader in Finally stops later fills, such as the thumb, from
                ' inheriting the gradient even if the draw throws.
                _fill.Shader = Nothing
            End Try
        End Using

        ' The border width is a fixed 1 pixel and is not scaled by DPI.
        _stroke.StrokeWidth = 1.0F
        _stroke.Color = border
        canvas.DrawRoundRect(trackRect, trackRect.Height * 0.5F, trackRect.Height * 0.5F, _stroke)
    End Sub

    ''' <summary>
    ''' Colour precedence matches the track: disabled, then checked, then unchecked. The highlight
    ''' is drawn before the border so the outline stays on top.
    ''' </summary>
    Private Sub DrawThumb(ByVal canvas As SKCanvas, ByVal thumbRect As SKRect, ByVal tsTheme As IMASToggleSwitchTheme, ByVal isEnabled As Boolean, ByVal isChecked As Boolean)
        If canvas Is Nothing OrElse thumbRect.Width <= 1.0F OrElse thumbRect.Height <= 1.0F Then Return

        Dim fill As SKColor
        Dim border As SKColor
        If Not isEnabled Then
            fill = tsTheme.Thumb.DisabledFill
            border = tsTheme.Thumb.DisabledBorder
        ElseIf isChecked Then
            fill = tsTheme.Thumb.OnFill
            border = tsTheme.Thumb.OnBorder
        Else
            fill = tsTheme.Thumb.OffFill
            border = tsTheme.Thumb.OffBorder
        End If

        ' Clears any shader left on the shared fill paint, so the flat thumb colour is used.
        _fill.Shader = Nothing
        _fill.Color = fill
        canvas.DrawOval(thumbRect, _fill)
        DrawThumbHighlight(canvas, thumbRect, isEnabled, isChecked)

        _stroke.StrokeWidth = 1.0F
        _stroke.Color = border
        canvas.DrawOval(thumbRect, _stroke)
    End Sub

    ''' <summary>
    ''' The highlight alpha is 70 when checked, 50 when unchecked and 24 when disabled. For a 16 px
    ''' thumb, the inset is 2.88, giving a rectangle about 10.24 wide and about 4.71 tall, covering
    ''' the upper 46 percent.
    ''' </summary>
    Private Sub DrawThumbHighlight(ByVal canvas As SKCanvas, ByVal thumbRect As SKRect, ByVal isEnabled As Boolean, ByVal isChecked As Boolean)
        If canvas Is Nothing OrElse thumbRect.Width <= 4.0F OrElse thumbRect.Height <= 4.0F Then Return

        Dim alpha As Byte = If(isEnabled, If(isChecked, CByte(70), CByte(50)), CByte(24))
        Dim inset As Single = Math.Max(1.0F, thumbRect.Width * 0.18F)
        Dim highlightRect As SKRect = thumbRect
        highlightRect.Inflate(-inset, -inset)
        ' Keeps the highlight at least 1 pixel tall after it is cut to 46 percent of its height.
        highlightRect.Bottom = Math.Max(highlightRect.Top + 1.0F, highlightRect.Top + (highlightRect.Height * 0.46F))
        If highlightRect.Width <= 1.0F OrElse highlightRect.Height <= 1.0F Then Return

        _fill.Shader = Nothing
        _fill.Color = ColorMath.WithAlpha(SKColors.White, alpha)
        canvas.DrawOval(highlightRect, _fill)
    End Sub

    Private Sub DrawLabel(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal textRect As SKRect, ByVal dpi As Single, ByVal text As String, ByVal tsTheme As IMASToggleSwitchTheme, ByVal isEnabled As Boolean)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse textRect.Width <= 1.0F OrElse textRect.Height <= 1.0F Then Return
        If String.IsNullOrEmpty(text) OrElse tsTheme Is Nothing OrElse tsTheme.Text Is Nothing Then Return

        ' Body style is also the style the layout helper measured with, so the text width matches
        ' the space reserved in textRect.
        Dim labelColor As SKColor = If(isEnabled, tsTheme.Text.Normal, tsTheme.Text.Disabled)

        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, labelColor)
    End Sub

    ''' <summary>
    ''' Priority order is Disabled, Pressed, Focused, Hovered, Checked and then Enabled. A focused
    ''' switch that is also hovered therefore reports Focused.
    ''' </summary>
    Private Shared Function ResolveSwitchDRAVOLIOInteractionState(ByVal isEnabled As Boolean, ByVal isHover As Boolean, ByVal isPressed As Boolean, ByVal hasFocus As Boolean, ByVal isChecked As Boolean) As DRAVOLIOInteractionState
        If Not isEnabled Then Return DRAVOLIOInteractionState.Disabled
        If isPressed Then Return DRAVOLIOInteractionState.Pressed
        If hasFocus Then Return DRAVOLIOInteractionState.Focused
        If isHover Then Return DRAVOLIOInteractionState.Hovered
        If isChecked Then Return DRAVOLIOInteractionState.Checked
        Return DRAVOLIOInteractionState.Enabled
    End Function
End Class
End Namespace
