Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Text colours. The tertiary tone is the muted text and the on-dark tone the inverse text.
    ''' </summary>
    Friend NotInheritable Class TextColorTheme
        Implements IMASTextColorTheme

        ''' <summary>
        ''' All seven colours are SKColor structures, so no Nothing checks are needed. Several
        ''' parameter names differ from the properties they fill; for example, onBrandStrong fills
        ''' OnBrandPrimaryStrongText.
        ''' </summary>
        Friend Sub New(primary As SKColor,
                       secondary As SKColor,
                       tertiary As SKColor,
                       disabled As SKColor,
                       onDark As SKColor,
                       onBrandPrimary As SKColor,
                       onBrandStrong As SKColor)
            ' These assignments map parameters to properties by meaning, not by name. When
            ' reordering or renaming, keep tertiary going to MutedText and onDark going to
            ' InverseText.
            _PrimaryText = primary
            _SecondaryText = secondary
            _MutedText = tertiary
            _DisabledText = disabled
            _InverseText = onDark
            _OnBrandPrimaryText = onBrandPrimary
            _OnBrandPrimaryStrongText = onBrandStrong
        End Sub

        ''' <summary>
        ''' The properties are read-only and set only in the constructor. No text tone is derived
        ''' from another.
        ''' </summary>
        Public ReadOnly Property PrimaryText As SKColor Implements IMASTextColorTheme.PrimaryText
        Public ReadOnly Property SecondaryText As SKColor Implements IMASTextColorTheme.SecondaryText
        Public ReadOnly Property MutedText As SKColor Implements IMASTextColorTheme.MutedText
        Public ReadOnly Property DisabledText As SKColor Implements IMASTextColorTheme.DisabledText
        Public ReadOnly Property InverseText As SKColor Implements IMASTextColorTheme.InverseText
        Public ReadOnly Property OnBrandPrimaryText As SKColor Implements IMASTextColorTheme.OnBrandPrimaryText
        Public ReadOnly Property OnBrandPrimaryStrongText As SKColor Implements IMASTextColorTheme.OnBrandPrimaryStrongText

    End Class
End Namespace
