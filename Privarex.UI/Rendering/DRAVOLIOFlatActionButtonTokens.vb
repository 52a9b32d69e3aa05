' Names each alpha, ratio and DIP size used by the flat action button painter. Alphas are bytes on
' the 0–255 scale; DIP values are multiplied by the DPI factor at draw time.
Namespace Rendering
''' <summary>
''' These values equal the literals in DRAVOLIOFlatActionButtonPainter.ResolveState and
''' DrawGlyphAndLabel; a change here must be matched there.
''' </summary>
Friend NotInheritable Class DRAVOLIOFlatActionButtonTokens
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Normal and disabled share zero fill and stroke alpha, so an idle button that is not
    ''' emphasized shows no background.
    ''' </summary>
    Friend Const NormalFillAlpha As Byte = 0
    Friend Const HoverFillAlpha As Byte = 86
    Friend Const PressedFillAlpha As Byte = 116
    Friend Const DisabledFillAlpha As Byte = 0
    Friend Const EmphasizedFillAlpha As Byte = 52
    Friend Const NormalStrokeAlpha As Byte = 0
    Friend Const HoverStrokeAlpha As Byte = 92
    Friend Const PressedStrokeAlpha As Byte = 112
    Friend Const DisabledStrokeAlpha As Byte = 0
    Friend Const EmphasizedStrokeAlpha As Byte = 54
    Friend Const NormalShadowAlpha As Byte = 0
    Friend Const HoverShadowAlpha As Byte = 0
    Friend Const PressedShadowAlpha As Byte = 0
    Friend Const NormalIconAlpha As Byte = 224
    Friend Const NormalTextAlpha As Byte = 214
    Friend Const DisabledIconAlpha As Byte = 92
    Friend Const DisabledTextAlpha As Byte = 104

    ''' <summary>
    ''' Most ratios are fractions of the button height; IconSizeRatio is instead a fraction of the
    ''' icon area's shorter side.
    ''' </summary>
    Friend Const RadiusMinDip As Single = 6.0F
    Friend Const RadiusRatio As Single = 0.18F
    Friend Const StrokeWidthDip As Single = 1.0F
    Friend Const ShadowOffsetDip As Single = 0.0F
    Friend Const CompactIconInsetMinDip As Single = 7.0F
    Friend Const CompactIconInsetRatio As Single = 0.24F
    Friend Const IconTopInsetDip As Single = 4.0F
    Friend Const IconAreaHeightRatio As Single = 0.54F
    Friend Const IconSizeRatio As Single = 0.66F
    Friend Const IconSizeMinDip As Single = 16.5F
    Friend Const IconSizeMaxDip As Single = 27.0F
    Friend Const LabelTopRatio As Single = 0.58F
    Friend Const LabelSideInsetDip As Single = 4.0F
    Friend Const LabelBottomInsetDip As Single = 4.0F
End Class
End Namespace
