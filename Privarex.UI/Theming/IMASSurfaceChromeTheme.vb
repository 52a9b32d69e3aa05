' Chrome colors and strengths for themed surfaces: a header gradient with sheen and separator,
' five text roles, three shadow tones, light and dark dividers, and a glow. All members are
' SKColor except the two default strengths.
Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASSurfaceChromeTheme

        ReadOnly Property HeaderTop As SKColor
        ReadOnly Property HeaderMid As SKColor
        ReadOnly Property HeaderBottom As SKColor
        ReadOnly Property HeaderSheen As SKColor
        ReadOnly Property HeaderSeparator As SKColor
        ReadOnly Property TextTitle As SKColor
        ReadOnly Property TextSubtitle As SKColor
        ReadOnly Property TextIcon As SKColor
        ReadOnly Property TextDetail As SKColor
        ReadOnly Property TextAccent As SKColor
        ReadOnly Property ShadowBase As SKColor
        ReadOnly Property ShadowAmbient As SKColor
        ReadOnly Property ShadowContact As SKColor
        ''' <summary>
        ''' These two strengths are plain Integers, and this contract places no range on them.
        ''' </summary>
        ReadOnly Property DefaultBorderStrength As Integer
        ReadOnly Property DefaultSurfaceStrength As Integer
        ReadOnly Property DividerLight As SKColor
        ReadOnly Property DividerDark As SKColor
        ReadOnly Property Glow As SKColor

    End Interface
End Namespace
