Option Strict On
Option Explicit On

Imports Privarex.UI.Components

Namespace Theming
    ''' <summary>
    ''' Button family theme: one recipe per personality, each with four variants picked by intent.
    ''' </summary>
    Friend NotInheritable Class ButtonTheme
        Implements IMASButtonTheme

        ''' <summary>
        ''' Both fields are set once and non-null after construction, so ResolveVariant can
        ''' dereference either without a check.
        ''' </summary>
        Private ReadOnly _dravolio As ButtonPersonalityThemeRecipe
        Private ReadOnly _tal As ButtonPersonalityThemeRecipe

        Friend Sub New(dravolio As ButtonPersonalityThemeRecipe, tal As ButtonPersonalityThemeRecipe)
            If dravolio Is Nothing Then Throw New ArgumentNullException(NameOf(dravolio))
            If tal Is Nothing Then Throw New ArgumentNullException(NameOf(tal))
            _dravolio = dravolio
            _tal = tal
        End Sub

        ''' <summary>
        ''' Surface, Text and Interaction each resolve the variant afresh. For example, (Tal,
        ''' Danger) goes to _tal.ForIntent and returns its Destructive recipe. Surface can return
        ''' Nothing, because ButtonVariantRecipe allows an unset surface; callers must handle that.
        ''' </summary>
        Public Function Surface(personality As DRAVOLIOButtonPersonality, intent As DRAVOLIOButtonIntent) As DRAVOLIOButtonSurfaceTheme Implements IMASButtonTheme.Surface
            Return ResolveVariant(personality, intent).Surface
        End Function

        Public Function Text(personality As DRAVOLIOButtonPersonality, intent As DRAVOLIOButtonIntent) As DRAVOLIOButtonTextTheme Implements IMASButtonTheme.Text
            Return ResolveVariant(personality, intent).Text
        End Function

        Public Function Interaction(personality As DRAVOLIOButtonPersonality, intent As DRAVOLIOButtonIntent) As DRAVOLIOButtonInteractionTheme Implements IMASButtonTheme.Interaction
            Return ResolveVariant(personality, intent).Interaction
        End Function

        ''' <summary>
        ''' Tal uses its own recipe; DRAVOLIO and any other personality use the DRAVOLIO recipe.
        ''' </summary>
        Private Function ResolveVariant(personality As DRAVOLIOButtonPersonality, intent As DRAVOLIOButtonIntent) As ButtonVariantRecipe
            Dim recipe = If(personality = DRAVOLIOButtonPersonality.Tal, _tal, _dravolio)
            ' ForIntent falls back to the neutral variant for any intent it does not list, so this
            ' call always returns a recipe, never Nothing.
            Return recipe.ForIntent(intent)
        End Function

    End Class
End Namespace
