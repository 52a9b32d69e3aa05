' Collects breadcrumb constants in one uninstantiable class: sizes, paddings and radii in DIP, an
' item limit, separator and placeholder strings, and byte alpha levels from 0 to 255.
Namespace Values

    ''' <summary>
    ''' Semantic dimensions, spacing, radii, and alpha ladders for breadcrumb surfaces.
    ''' </summary>
    Friend NotInheritable Class BreadcrumbTokens

        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Widths form a ladder, 140 below the preferred range of 260 to 520. The height of 36 sits
        ''' above its floor of 28.
        ''' </summary>
        Friend Const MinWidthDip As Single = 140.0F
        Friend Const PreferredMinWidthDip As Single = 260.0F
        Friend Const PreferredMaxWidthDip As Single = 520.0F
        Friend Const HeightDip As Single = 36.0F
        Friend Const MinHeightDip As Single = 28.0F
        Friend Const PaddingHorizontalDip As Single = 8.0F
        Friend Const PaddingVerticalDip As Single = 4.0F
        Friend Const ItemPaddingHorizontalDip As Single = 9.0F
        Friend Const ItemPaddingVerticalDip As Single = 3.0F
        Friend Const ItemMinWidthDip As Single = 22.0F
        Friend Const SeparatorGapDip As Single = 3.5F
        Friend Const SeparatorWidthDip As Single = 12.0F
        Friend Const ItemRadiusDip As Single = 9.0F
        Friend Const FocusStrokeDip As Single = 1.2F

        ''' <summary>
        ''' DefaultSelectedIndex of -1 lies outside the index range 0 to 15 that MaxItems allows.
        ''' </summary>
        Friend Const MaxItems As Integer = 16
        Friend Const DefaultSelectedIndex As Integer = -1

        Friend Const SeparatorText As String = "›"
        ''' <summary>
        ''' RtlSeparatorText is the counterpart of SeparatorText, pointing the other way.
        ''' </summary>
        Friend Const RtlSeparatorText As String = "‹"
        Friend Const OverflowText As String = "…"
        Friend Const EmptyText As String = "Home"

        ''' <summary>
        ''' Interaction alphas rise from hover 28 through selected 34 to pressed 42. Text alphas
        ''' fall from 218 through muted 170 to disabled 115.
        ''' </summary>
        Friend Const ItemHoverAlpha As Byte = 28
        Friend Const ItemPressedAlpha As Byte = 42
        Friend Const ItemSelectedAlpha As Byte = 34
        Friend Const FocusAlpha As Byte = 150
        Friend Const SeparatorAlpha As Byte = 135
        Friend Const TextAlpha As Byte = 218
        Friend Const MutedTextAlpha As Byte = 170
        Friend Const DisabledTextAlpha As Byte = 115
        Friend Const OverflowTextAlpha As Byte = 150

    End Class

End Namespace
