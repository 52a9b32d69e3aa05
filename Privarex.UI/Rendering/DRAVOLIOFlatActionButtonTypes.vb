' Describes flat action buttons in SkiaSharp colours and rectangles. It covers a glyph kind, an
' eight-colour palette, and a resolved state with one colour per role plus a shadow alpha. A spec
' carries the button rectangle, DPI, interaction flags, and icon and label sizing values.
Imports SkiaSharp

Namespace Rendering
    Friend Enum DRAVOLIOFlatActionButtonGlyphKind
        ''' <summary>
        ''' Values are explicit, so reordering these members leaves stored numbers unchanged; None 0
        ''' is also the glyph of a new spec.
        ''' </summary>
        None = 0
        ZoomIn = 1
        ZoomOut = 2
        Fit = 3
        RotateRight = 4
        FlipHorizontal = 5
        Export = 6
        ResetView = 7
    End Enum

    ''' <summary>
    ''' This holds separate icon colours for normal, hover and pressed states.
    ''' DRAVOLIOFlatActionButtonResolvedState keeps only one.
    ''' </summary>
    Friend Structure DRAVOLIOFlatActionButtonPalette
        Friend Fill As SKColor
        Friend Stroke As SKColor
        Friend SurfaceFill As SKColor
        Friend SurfaceStroke As SKColor
        Friend Icon As SKColor
        Friend IconHover As SKColor
        Friend IconPressed As SKColor
        Friend Text As SKColor
    End Structure

    Friend Structure DRAVOLIOFlatActionButtonResolvedState
        Friend Fill As SKColor
        Friend Stroke As SKColor
        Friend Icon As SKColor
        Friend Text As SKColor
        Friend ShadowAlpha As Byte
    End Structure

    Friend Structure DRAVOLIOFlatActionButtonSpec
        Friend Rect As SKRect
        Friend Glyph As DRAVOLIOFlatActionButtonGlyphKind
        Friend Label As String
        Friend Dpi As Single
        Friend Compact As Boolean
        ''' <summary>
        ''' In a new spec Enabled is False, every ratio, inset and Dpi is 0, and Label is Nothing
        ''' until assigned.
        ''' </summary>
        Friend Enabled As Boolean
        Friend IsHover As Boolean
        Friend IsPressed As Boolean
        Friend IconTopInsetDip As Single
        Friend IconAreaHeightRatio As Single
        Friend IconSizeRatio As Single
        Friend IconSizeMinDip As Single
        Friend IconSizeMaxDip As Single
        Friend LabelTopRatio As Single
        Friend LabelBottomInsetDip As Single
        Friend Emphasized As Boolean
    End Structure

End Namespace
