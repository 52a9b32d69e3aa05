' Collects command palette constants in one uninstantiable class: desired and minimum sizes in
' DIP, layout gaps and paddings, row and column widths, corner radii, strokes, byte alpha levels,
' and a cap on rendered rows.
Namespace Values

    ''' <summary>
    ''' Semantic dimensions, spacing, radii, and alpha ladders for command palette surfaces.
    ''' </summary>
    Friend NotInheritable Class CommandPaletteTokens

        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Desired size 520 by 420 sits above the minimum of 360 by 260.
        ''' </summary>
        Friend Const DesiredWidthDip As Single = 520.0F
        Friend Const DesiredHeightDip As Single = 420.0F
        Friend Const MinWidthDip As Single = 360.0F
        Friend Const MinHeightDip As Single = 260.0F
        Friend Const PaddingDip As Single = 16.0F
        Friend Const HeaderHeightDip As Single = 28.0F
        Friend Const SearchHeightDip As Single = 44.0F
        Friend Const HeaderSearchGapDip As Single = 10.0F
        Friend Const SearchResultsGapDip As Single = 12.0F
        ''' <summary>
        ''' Each row takes 56 plus a 6 gap, so n rows stack to 62n - 6. At the cap of 48 rows that
        ''' is 2970, about seven times DesiredHeightDip.
        ''' </summary>
        Friend Const RowHeightDip As Single = 56.0F
        Friend Const RowGapDip As Single = 6.0F
        Friend Const RowPaddingHorizontalDip As Single = 14.0F
        Friend Const RowPaddingVerticalDip As Single = 8.0F
        Friend Const CategoryWidthDip As Single = 112.0F
        Friend Const ShortcutWidthDip As Single = 76.0F
        Friend Const CornerRadiusDip As Single = 18.0F
        Friend Const SearchRadiusDip As Single = 12.0F
        Friend Const RowRadiusDip As Single = 12.0F
        Friend Const StrokeDip As Single = 1.0F
        Friend Const FocusStrokeDip As Single = 2.0F

        ''' <summary>
        ''' Text alphas step down from title 245 through body 222 and muted 166 to disabled 104.
        ''' </summary>
        Friend Const TitleAlpha As Byte = 245
        Friend Const BodyAlpha As Byte = 222
        Friend Const MutedAlpha As Byte = 166
        Friend Const DisabledAlpha As Byte = 104
        Friend Const SurfaceAlpha As Byte = 244
        Friend Const SearchFillAlpha As Byte = 82
        Friend Const RowHoverAlpha As Byte = 28
        Friend Const RowSelectedAlpha As Byte = 48
        Friend Const BorderAlpha As Byte = 74
        Friend Const FocusAlpha As Byte = 190
        Friend Const EmptyAlpha As Byte = 176

        Friend Const MaxRenderedRows As Integer = 48

    End Class

End Namespace
