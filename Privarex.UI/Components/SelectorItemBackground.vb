Imports SkiaSharp
Imports Privarex.UI.Theming

Namespace Components
    ''' <summary>
    ''' The surface behind a selector item list. It paints the themed background through
    ''' BackgroundPainter, which caches the picture per size, dpi and palette.
    ''' </summary>
    Friend NotInheritable Class SelectorItemBackground
        Implements IDisposable

        ''' <summary>
        ''' Default is zero, the palette an unset property reads.
        ''' </summary>
        Friend Enum CardPaletteType
            [Default]
            Secondary
        End Enum

        Private ReadOnly _painter As New BackgroundPainter()
        Private _disposed As Boolean

        Friend Property Palette As CardPaletteType = CardPaletteType.Default

        Friend Sub Draw(ctx As DRAVOLIOThemeContext, canvas As SKCanvas, boundsPx As SKRect, dpi As Single)
            If _disposed Then Return

            _painter.Palette = If(Palette = CardPaletteType.Secondary, DRAVOLIOBackgroundPalette.Secondary, DRAVOLIOBackgroundPalette.Default)
            _painter.Render(canvas, ctx, boundsPx, dpi)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            _painter.Dispose()
        End Sub
    End Class
End Namespace
