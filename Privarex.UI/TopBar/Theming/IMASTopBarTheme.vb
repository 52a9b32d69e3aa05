Imports System.ComponentModel
Imports SkiaSharp

Namespace TopBar.Theming

    ''' <summary>
    ''' Internal semantic TopBar slot set consumed by the TopBar control.
    ''' This interface defines meaning and naming; concrete colors belong to theme
    ''' implementations, while typed token values stay with DRAVOLIOTheme.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASTopBarTheme

        ''' <summary>
        ''' Slots are grouped: bar fill first, then edge lines, the separator, shadows and title
        ''' text.
        ''' </summary>
        ReadOnly Property BarBase As SKColor
        ReadOnly Property BarTopLift As SKColor
        ReadOnly Property BarBottomShade As SKColor
        ReadOnly Property BarSheen As SKColor
        ReadOnly Property OuterHairlineBase As SKColor
        ReadOnly Property InnerHighlightBase As SKColor
        ReadOnly Property InnerShadeBase As SKColor
        ReadOnly Property BottomSeparator As SKColor
        ReadOnly Property ShadowBase As SKColor
        ReadOnly Property InnerShadowBase As SKColor
        ''' <summary>
        ''' TitleText is the only text slot in this set.
        ''' </summary>
        ReadOnly Property TitleText As SKColor

    End Interface

End Namespace
