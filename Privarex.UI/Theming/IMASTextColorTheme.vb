Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Friend scope limits these read-only SkiaSharp text colors to this assembly, and the Advanced
    ''' editor-browsable state hides the interface from default completion lists.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASTextColorTheme

        ''' <summary>
        ''' The OnBrandPrimary slots pair with BrandPrimary and BrandPrimaryStrong in
        ''' IMASBrandTheme.
        ''' </summary>
        ReadOnly Property PrimaryText As SKColor
        ReadOnly Property SecondaryText As SKColor
        ReadOnly Property MutedText As SKColor
        ReadOnly Property DisabledText As SKColor
        ''' <summary>
        ''' InverseText is a slot of its own, apart from the two on-brand colors.
        ''' </summary>
        ReadOnly Property InverseText As SKColor
        ReadOnly Property OnBrandPrimaryText As SKColor
        ReadOnly Property OnBrandPrimaryStrongText As SKColor

    End Interface
End Namespace
