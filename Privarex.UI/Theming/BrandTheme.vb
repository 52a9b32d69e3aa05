Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Brand tones derived from a seed.
    ''' </summary>
    Friend NotInheritable Class BrandTheme
        Implements IMASBrandTheme

        ''' <summary>
        ''' All eight arguments are SKColor, so swapping two positions still compiles and silently
        ''' exchanges those tones. Callers should match this exact order or use named arguments.
        ''' </summary>
        Friend Sub New(brandPrimary As SKColor,
                       brandPrimaryStrong As SKColor,
                       brandPrimarySoft As SKColor,
                       brandSecondary As SKColor,
                       brandSecondarySoft As SKColor,
                       brandSilver As SKColor,
                       brandSilverSoft As SKColor,
                       brandHighlight As SKColor)
            ' SKColor is a value type, so each assignment stores a copy. The theme keeps these
            ' tones no matter what the caller does with its own variables afterwards.
            _BrandPrimary = brandPrimary
            _BrandPrimaryStrong = brandPrimaryStrong
            _BrandPrimarySoft = brandPrimarySoft
            _BrandSecondary = brandSecondary
            _BrandSecondarySoft = brandSecondarySoft
            _BrandSilver = brandSilver
            _BrandSilverSoft = brandSilverSoft
            _BrandHighlight = brandHighlight
        End Sub

        ''' <summary>
        ''' Each tone is read-only and fixed at construction. Any colour, including a fully
        ''' transparent one, is accepted without checks.
        ''' </summary>
        Public ReadOnly Property BrandPrimary As SKColor Implements IMASBrandTheme.BrandPrimary
        Public ReadOnly Property BrandPrimaryStrong As SKColor Implements IMASBrandTheme.BrandPrimaryStrong
        Public ReadOnly Property BrandPrimarySoft As SKColor Implements IMASBrandTheme.BrandPrimarySoft
        Public ReadOnly Property BrandSecondary As SKColor Implements IMASBrandTheme.BrandSecondary
        Public ReadOnly Property BrandSecondarySoft As SKColor Implements IMASBrandTheme.BrandSecondarySoft
        Public ReadOnly Property BrandSilver As SKColor Implements IMASBrandTheme.BrandSilver
        Public ReadOnly Property BrandSilverSoft As SKColor Implements IMASBrandTheme.BrandSilverSoft
        Public ReadOnly Property BrandHighlight As SKColor Implements IMASBrandTheme.BrandHighlight

    End Class
End Namespace
