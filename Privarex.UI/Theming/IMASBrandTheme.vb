' Brand colors as SkiaSharp values: a primary with strong and soft variants, a secondary with a
' soft variant, a silver with a soft variant, and one highlight. The contract is marked Advanced
' for editor browsing.
Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASBrandTheme

        ReadOnly Property BrandPrimary As SKColor
        ReadOnly Property BrandPrimaryStrong As SKColor
        ReadOnly Property BrandPrimarySoft As SKColor
        ReadOnly Property BrandSecondary As SKColor
        ReadOnly Property BrandSecondarySoft As SKColor
        ReadOnly Property BrandSilver As SKColor
        ReadOnly Property BrandSilverSoft As SKColor
        ReadOnly Property BrandHighlight As SKColor

    End Interface
End Namespace
