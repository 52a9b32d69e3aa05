' Collects checkbox constants in one uninstantiable class: box and label spacing, fallback text
' metrics, glyph and focus-ring geometry, alpha levels, a text scale of 1, and a constant that
' turns shadows off.
Namespace Values

    ''' <summary>
    ''' Semantic dimensions, spacing, glyph proportions, and alpha tiers for checkbox-like controls.
    ''' </summary>
    Friend NotInheritable Class CheckBoxTokens

        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' MinHeight of 24 is 6 more than the 18 box.
        ''' </summary>
        Friend Const BoxSize As Single = 18.0F
        Friend Const MinHeight As Single = 24.0F
        Friend Const LabelGap As Single = 8.0F
        Friend Const TextPadRight As Single = 4.0F
        Friend Const HitPadAfterText As Single = 6.0F
        Friend Const MinLabelWidth As Single = 18.0F
        Friend Const VerticalTextSafetyPad As Single = 4.0F
        ''' <summary>
        ''' Fallback metrics: a 7-per-character width and a 17 text height.
        ''' </summary>
        Friend Const FallbackCharacterWidth As Single = 7.0F
        Friend Const FallbackTextHeight As Single = 17.0F

        ''' <summary>
        ''' A 4 inset on each side of the 18 box leaves 10 for the check glyph.
        ''' </summary>
        Friend Const GlyphInset As Single = 4.0F
        Friend Const GlyphStroke As Single = 2.0F
        Friend Const MixedGlyphWidth As Single = 8.0F
        Friend Const MixedGlyphStroke As Single = 2.0F
        Friend Const FocusRingInset As Single = 0.0F
        Friend Const FocusRingWidth As Single = 1.05F

        Friend Const CheckedFillAlpha As Byte = 54
        Friend Const CheckedRingAlpha As Byte = 92
        Friend Const DisabledGlyphAlpha As Byte = 120

        Friend Const TextScale As Single = 1.0F
        Friend Const ShadowEnabled As Boolean = False

    End Class

End Namespace
