Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Surface, text and interaction colours of one button variant. The surface may be Nothing
    ''' when the foundation left that button surface unset.
    ''' </summary>
    Friend NotInheritable Class ButtonVariantRecipe

        Friend Sub New(surface As DRAVOLIOButtonSurfaceTheme,
                       text As DRAVOLIOButtonTextTheme,
                       interaction As DRAVOLIOButtonInteractionTheme)
            If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
            If interaction Is Nothing Then Throw New ArgumentNullException(NameOf(interaction))
            _Surface = surface
            _Text = text
            _Interaction = interaction
        End Sub

        Friend ReadOnly Property Surface As DRAVOLIOButtonSurfaceTheme
        Friend ReadOnly Property Text As DRAVOLIOButtonTextTheme
        Friend ReadOnly Property Interaction As DRAVOLIOButtonInteractionTheme

    End Class
End Namespace
