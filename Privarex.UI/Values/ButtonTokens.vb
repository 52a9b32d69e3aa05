' Collects button constants in one uninstantiable class: default and minimum sizes, padding, icon
' metrics, split-button widths with a menu owner key, and a glyph-button size ladder.
Namespace Values

    ''' <summary>
    ''' Semantic dimensions, spacing, and behavior constants for button controls.
    ''' </summary>
    Friend NotInheritable Class ButtonTokens

        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Small negative offsets applied to text and icon placement, each below a quarter of a
        ''' unit.
        ''' </summary>
        Friend Const TextBaselineNudge As Single = -0.15F
        Friend Const IconCenterNudgeY As Single = -0.1F
        Friend Const DefaultWidth As Single = 76.0F
        Friend Const DefaultHeight As Single = 42.0F
        Friend Const MinWidth As Single = 58.0F
        Friend Const MinHeight As Single = 35.7F
        Friend Const PaddingX As Single = 14.0F
        Friend Const ContentVerticalSafetyPad As Single = 8.0F
        Friend Const IconSize As Single = 17.0F
        Friend Const IconGap As Single = 9.0F

        ''' <summary>
        ''' With the 36-wide menu part, a default split button leaves 132 - 36 = 96 for its main
        ''' part, and the minimum leaves 92 - 36 = 56.
        ''' </summary>
        Friend Const SplitButtonDefaultWidth As Single = 132.0F
        Friend Const SplitButtonMinimumWidth As Single = 92.0F
        Friend Const SplitButtonMenuWidth As Single = 36.0F
        Friend Const SplitButtonMenuOwnerKey As String = "DRAVOLIO.SplitButton.Menu"

        ''' <summary>
        ''' Glyph sides step down from 32 to 28 to 24.
        ''' </summary>
        Friend Const GlyphDefaultSide As Single = 32.0F
        Friend Const GlyphToolbarSide As Single = 28.0F
        Friend Const GlyphMinimumSide As Single = 24.0F
        Friend Const GlyphContentInset As Single = 4.0F
        Friend Const GlyphVisualOverflow As Single = 1.0F

    End Class

End Namespace
