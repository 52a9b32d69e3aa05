Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The four button variants of one personality: neutral, primary, subtle and destructive.
    ''' </summary>
    Friend NotInheritable Class ButtonPersonalityThemeRecipe

        Friend Sub New(neutral As ButtonVariantRecipe,
                       primary As ButtonVariantRecipe,
                       subtle As ButtonVariantRecipe,
                       destructive As ButtonVariantRecipe)
            If neutral Is Nothing Then Throw New ArgumentNullException(NameOf(neutral))
            If primary Is Nothing Then Throw New ArgumentNullException(NameOf(primary))
            If subtle Is Nothing Then Throw New ArgumentNullException(NameOf(subtle))
            If destructive Is Nothing Then Throw New ArgumentNullException(NameOf(destructive))
            _Neutral = neutral
            _Primary = primary
            _Subtle = subtle
            _Destructive = destructive
        End Sub

        Friend ReadOnly Property Neutral As ButtonVariantRecipe
        Friend ReadOnly Property Primary As ButtonVariantRecipe
        Friend ReadOnly Property Subtle As ButtonVariantRecipe
        Friend ReadOnly Property Destructive As ButtonVariantRecipe

        ''' <summary>
        ''' Default maps to the neutral variant and Danger to the destructive one. Any other
        ''' value falls back to neutral.
        ''' </summary>
        Friend Function ForIntent(intent As DRAVOLIOButtonIntent) As ButtonVariantRecipe
            Select Case intent
                Case DRAVOLIOButtonIntent.Primary
                    Return _Primary
                Case DRAVOLIOButtonIntent.Subtle
                    Return _Subtle
                Case DRAVOLIOButtonIntent.Danger
                    Return _Destructive
                Case Else
                    Return _Neutral
            End Select
        End Function

    End Class
End Namespace
