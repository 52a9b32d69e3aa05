' Paints one media button. It snaps the rect to half pixels, resolves the corner radius and the
' state-dependent palette, then draws the surface and, over it, the icon and label.
Imports SkiaSharp
Imports Privarex.UI.Theming
Imports Privarex.UI.General

Namespace Components
Friend NotInheritable Class DRAVOLIOMediaButtonRenderer
    Private Sub New()
    End Sub

    Friend Shared Sub Draw(canvas As SKCanvas,
                           ctx As DRAVOLIOThemeContext,
                           style As DRAVOLIOMediaVisualStyle,
                           button As DRAVOLIOMediaButtonModel,
                           state As DRAVOLIOMediaButtonState,
                           dpi As Single)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse style Is Nothing Then
            Return
        End If
        ' Buttons 1 px or smaller in either dimension draw nothing.
        If button.Rect.Width <= 1.0F OrElse button.Rect.Height <= 1.0F Then
            Return
        End If

        Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
        Dim snappedRect As SKRect = PixelSnap.SnapRectHalf(button.Rect)
        Dim radius As Single = DRAVOLIOMediaButtonLayoutResolver.ResolveRadius(snappedRect, safeDpi, button.Compact)
        Dim palette As DRAVOLIOMediaButtonPalette = DRAVOLIOMediaButtonPaletteResolver.Resolve(style, state)
        ' Content sinks 1 DIP only while the button is pressed and enabled; a pressed disabled
        ' button does not move.
        Dim contentOffsetY As Single = If(state.Pressed AndAlso state.Enabled, 1.0F * safeDpi, 0.0F)

        DRAVOLIOMediaButtonSurfacePainter.Draw(canvas, snappedRect, radius, safeDpi, palette)

        ' The snapped rect and the already scaled DPI are passed on, so surface and content line
        ' up on the same pixel grid.
        DRAVOLIOMediaButtonContentPainter.Draw(canvas, ctx, snappedRect, button, safeDpi, palette, contentOffsetY)
    End Sub

End Class
End Namespace
