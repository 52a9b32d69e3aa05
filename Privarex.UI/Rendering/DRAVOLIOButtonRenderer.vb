' Paints DRAVOLIOButton instances onto a SkiaSharp canvas and hands the final visual pass to
' UnifiedButtonRenderer.Draw. Before drawing, it checks the inputs, opens an architecture render
' scope for the button's layers and snaps the target rectangle. One instance owns a
' RenderResources object, a primitives painter and a shadow painter, and every call to
' RenderSingle and RenderMany shares them. RenderMany walks parallel lists and calls RenderSingle
' once per item. After Dispose, both render methods return without drawing, so the instance cannot
' be reused.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Theming

Imports SkiaSharp

Namespace Rendering
''' <summary>
''' Centralized render pipeline for DRAVOLIOButton.
''' Owns shared button painters and delegates final button visual pass to UnifiedButtonRenderer.
''' </summary>
Friend NotInheritable Class DRAVOLIOButtonRenderer
    Implements IDisposable

    ''' <summary>
    ''' Passed into every UnifiedButtonRenderer.Draw call made by this instance and released in
    ''' Dispose, so it lives as long as the renderer.
    ''' </summary>
    Private ReadOnly _res As New UnifiedButtonRenderer.RenderResources()
    Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
    Private ReadOnly _shadow As New DRAVOLIOShadowPainter()
    ''' <summary>
    ''' Set only by Dispose; both render methods check it first and draw nothing once it is True.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Renders a single DRAVOLIOButton instance.
    ''' </summary>
    Friend Sub RenderSingle(
        ByVal canvas As SKCanvas,
        ByVal ctx As DRAVOLIOThemeContext,
        ByVal rect As SKRect,
        ByVal dpi As Single,
        ByVal spec As DRAVOLIOButtonSpec,
        ByVal state As DRAVOLIOButtonState,
        ByVal contract As DRAVOLIOResolvedComponentContract,
        Optional ByVal drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing,
        Optional ByVal drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing,
        Optional ByVal iconPlacement As DRAVOLIOButtonIconPlacement = DRAVOLIOButtonIconPlacement.Left)
        ' A missing canvas, theme context or spec is treated as nothing to draw, but a missing
        ' contract is an error that the caller must resolve before painting.
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse spec Is Nothing Then Return
        If contract Is Nothing Then
            Throw New ArgumentNullException(
                NameOf(contract),
                $"DRAVOLIOButtonRenderer requires a resolved architecture contract.")
        End If
        ' Declares the six layers this renderer may paint and requires the contract to cover at
        ' least one of them; this runs before the rectangle checks, so it happens even for empty
        ' rects.
        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOButton)(
            NameOf(DRAVOLIOButtonRenderer),
            contract,
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Shadow,
            DRAVOLIORenderLayer.Text,
            DRAVOLIORenderLayer.Hover,
            DRAVOLIORenderLayer.Pressed,
            DRAVOLIORenderLayer.Focus).RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed,
                DRAVOLIORenderLayer.Focus)
        If rect.IsEmpty Then Return

        ' Snapping to half pixels keeps one-pixel edges crisp; a rect that ends up 1 pixel or less
        ' in either direction after snapping, such as 0.8 wide, is skipped.
        Dim snappedRect As SKRect = PixelSnap.SnapRectHalf(rect)
        If snappedRect.Width <= 1.0F OrElse snappedRect.Height <= 1.0F Then Return

        ' The spec's IsEnabled overrides whatever the incoming state says, so the spec alone
        ' decides enablement for drawing.
        Dim renderState As DRAVOLIOButtonState = state
        renderState.IsEnabled = spec.IsEnabled

        ' A null Text becomes an empty string, and when no emphasis delegate is given the normal
        ' icon delegate is used for emphasis too.
        UnifiedButtonRenderer.Draw(
            canvas,
            ctx,
            _primitives,
            _shadow,
            snappedRect,
            spec.Personality,
            If(spec.Text, String.Empty),
            renderState,
            contract,
            spec.IsSelected,
            spec.IsDefault,
            spec.Intent,
            drawIcon,
            If(drawIconEmphasis, drawIcon),
            iconPlacement,
            dpi,
            _res)
    End Sub

    ''' <summary>
    ''' Renders multiple DRAVOLIOButton instances in a compact declarative sweep.
    ''' </summary>
    Friend Sub RenderMany(
        ByVal canvas As SKCanvas,
        ByVal ctx As DRAVOLIOThemeContext,
        ByVal rects As IReadOnlyList(Of SKRect),
        ByVal dpi As Single,
        ByVal specs As IReadOnlyList(Of DRAVOLIOButtonSpec),
        ByVal states As IReadOnlyList(Of DRAVOLIOButtonState),
        ByVal contract As DRAVOLIOResolvedComponentContract,
        Optional ByVal drawIcons As IReadOnlyList(Of Action(Of SKCanvas, SKRect, Single, SKColor)) = Nothing,
        Optional ByVal drawIconEmphases As IReadOnlyList(Of Action(Of SKCanvas, SKRect, Single, SKColor)) = Nothing)
        ' Null inputs, empty lists and mismatched lengths return without drawing or throwing; only
        ' a null contract throws.
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse rects Is Nothing OrElse specs Is Nothing OrElse states Is Nothing Then Return
        If contract Is Nothing Then
            Throw New ArgumentNullException(
                NameOf(contract),
                $"DRAVOLIOButtonRenderer requires a resolved architecture contract.")
        End If
        If rects.Count = 0 OrElse specs.Count = 0 OrElse states.Count = 0 Then Return

        ' All three lists must have the same count; for example, 3 rects with 2 specs draws no
        ' buttons at all rather than a partial set.
        If rects.Count <> specs.Count OrElse rects.Count <> states.Count Then Return

        ' Icon lists are optional, but a supplied list must have one entry per button; single
        ' entries may still be Nothing.
        If drawIcons IsNot Nothing AndAlso drawIcons.Count <> rects.Count Then Return
        If drawIconEmphases IsNot Nothing AndAlso drawIconEmphases.Count <> rects.Count Then Return

        For i As Integer = 0 To specs.Count - 1
            Dim drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing
            Dim drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing

            If drawIcons IsNot Nothing Then drawIcon = drawIcons(i)
            If drawIconEmphases IsNot Nothing Then drawIconEmphasis = drawIconEmphases(i)

            ' Each item goes through RenderSingle, so a null spec or a tiny rect skips only that
            ' button; icon placement is always Left here.
            RenderSingle(canvas, ctx, rects(i), dpi, specs(i), states(i), contract, drawIcon, drawIconEmphasis, DRAVOLIOButtonIconPlacement.Left)
        Next
    End Sub

    ''' <summary>
    ''' Safe to call twice: the flag is set before cleanup, so a second call returns at once.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True

        ' Each owned resource is disposed in its own Try, so a failure in one still lets the
        ' others release; the exception goes to the silencer instead of propagating.
        Try
            _res.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Buttons\DRAVOLIOButton\Rendering\DRAVOLIOButtonRenderer.vb", 151)
        End Try

        Try
            _primitives.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Buttons\DRAVOLIOButton\Rendering\DRAVOLIOButtonRenderer.vb", 157)
        End Try

        Try
            _shadow.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Buttons\DRAVOLIOButton\Rendering\DRAVOLIOButtonRenderer.vb", 163)
        End Try
    End Sub
End Class
End Namespace
