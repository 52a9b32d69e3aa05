' Declares a media container button's icon and label sizing, its glyph kinds and its twelve-color
' palette.
Imports SkiaSharp

Namespace Components
    ''' <summary>
    ''' All seven fields are Single and start at 0 in a default instance.
    ''' </summary>
    Friend Structure DRAVOLIOMediaButtonContentProfile
        Friend IconSize As Single
        Friend IconTop As Single
        Friend LabelTop As Single
        Friend LabelBottom As Single
        Friend LabelSideInset As Single
        Friend LabelTextSize As Single
        Friend OpticalOffsetY As Single
    End Structure

    ''' <summary>
    ''' None is zero, so a default value selects no glyph.
    ''' </summary>
    Friend Enum DRAVOLIOMediaButtonGlyphKind
        None
        ZoomOut
        ZoomIn
        Fit
        Actual
        RotateLeft
        RotateRight
        FlipHorizontal
        FlipVertical
        Reset
        Export
    End Enum

    ''' <summary>
    ''' Each SKColor field defaults to zero, which is fully transparent black.
    ''' </summary>
    Friend Structure DRAVOLIOMediaButtonPalette
        Friend TopFill As SKColor
        Friend BottomFill As SKColor
        Friend Stroke As SKColor
        Friend InnerStroke As SKColor
        Friend Highlight As SKColor
        Friend Shadow As SKColor
        Friend BottomShade As SKColor
        Friend SideRim As SKColor
        Friend IconShadow As SKColor
        Friend LabelShadow As SKColor
        Friend Icon As SKColor
        Friend Label As SKColor
    End Structure
End Namespace
