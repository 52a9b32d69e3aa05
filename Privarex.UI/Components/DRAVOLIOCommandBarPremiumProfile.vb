' Holds command-bar metrics in device-independent pixels along with a surface material key, and
' clamps each metric once in the constructor so that readers never see negative or degenerate
' sizes. The density check and the non-empty material key are two separate tests.
' ReadyForPremiumCommandBar requires both of them. CreateDefault passes values that sit exactly on
' the density thresholds.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Rendering

Namespace Components
    Friend NotInheritable Class DRAVOLIOCommandBarPremiumProfile
        Friend Sub New(ByVal horizontalPaddingDip As Single,
                       ByVal verticalInsetDip As Single,
                       ByVal gapDip As Single,
                       ByVal itemHeightDip As Single,
                       ByVal iconButtonWidthDip As Single,
                       ByVal separatorWidthDip As Single,
                       ByVal surfaceMaterialKey As String)
            _HorizontalPaddingDip = Math.Max(0.0!, horizontalPaddingDip)
            _VerticalInsetDip = Math.Max(0.0!, verticalInsetDip)
            _GapDip = Math.Max(0.0!, gapDip)
            ' The item height is floored at 8 and the icon and separator widths at 1, while
            ' padding, inset and gap only need to be non-negative. For example, an itemHeightDip
            ' of 3 is stored as 8.
            _ItemHeightDip = Math.Max(8.0!, itemHeightDip)
            _IconButtonWidthDip = Math.Max(1.0!, iconButtonWidthDip)
            _SeparatorWidthDip = Math.Max(1.0!, separatorWidthDip)
            _SurfaceMaterialKey = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(surfaceMaterialKey)
        End Sub

        Friend ReadOnly Property HorizontalPaddingDip As Single
        Friend ReadOnly Property VerticalInsetDip As Single
        Friend ReadOnly Property GapDip As Single
        Friend ReadOnly Property ItemHeightDip As Single
        Friend ReadOnly Property IconButtonWidthDip As Single
        Friend ReadOnly Property SeparatorWidthDip As Single
        Friend ReadOnly Property SurfaceMaterialKey As String

        Friend ReadOnly Property HasPremiumDensity As Boolean
            Get
                ' All three comparisons are inclusive. The default profile's 12/34/34 passes
                ' exactly, but a padding of 11.9 fails even if the other two values are large.
                Return HorizontalPaddingDip >= 12.0! AndAlso ItemHeightDip >= 34.0! AndAlso IconButtonWidthDip >= 34.0!
            End Get
        End Property

        Friend ReadOnly Property UsesOfficialSurfaceMaterialRoute As Boolean
            Get
                ' Reads Length directly, so the normalizer's result must be non-null. Only an
                ' empty normalized key makes this False.
                Return SurfaceMaterialKey.Length > 0
            End Get
        End Property

        Friend ReadOnly Property ReadyForPremiumCommandBar As Boolean
            Get
                Return HasPremiumDensity AndAlso UsesOfficialSurfaceMaterialRoute
            End Get
        End Property

        Friend Shared Function CreateDefault() As DRAVOLIOCommandBarPremiumProfile
            ' The arguments are, in order: padding 12, inset 5, gap 8, item height 34, icon width
            ' 34, separator width 12, material "auto".
            Return New DRAVOLIOCommandBarPremiumProfile(12.0!, 5.0!, 8.0!, 34.0!, 34.0!, 12.0!, "auto")
        End Function
    End Class
End Namespace
