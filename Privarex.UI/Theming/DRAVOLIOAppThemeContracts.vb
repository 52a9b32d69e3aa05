' Converts a public theme reference into the internal foundation or family contract, failing with
' InvalidOperationException when the theme does not implement it. Any theme derived from
' DRAVOLIOAppThemeBase passes both checks. A Nothing theme also throws, because TypeOf Nothing is
' never true.
Imports System
Namespace Theming

    Friend NotInheritable Class DRAVOLIOAppThemeContracts

        ''' <summary>
        ''' The private constructor stops instances from being created. Only the shared functions
        ''' are meant to be used.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Foundation(theme As IMASAppTheme) As IMASThemeFoundation
            Dim foundationTheme = TryCast(theme, IMASThemeFoundation)

            If TypeOf theme IsNot IMASThemeFoundation Then
                Throw New InvalidOperationException(
                    "The selected DRAVOLIO app theme does not provide the internal foundation contract required by Privarex UI rendering. " &
                    "Use a Privarex UI-provided theme or a theme derived inside Privarex UI from DRAVOLIOAppThemeBase.")
            End If

            Return foundationTheme
        End Function

        Friend Shared Function Families(theme As IMASAppTheme) As IMASThemeFamilies
            Dim familiesTheme = TryCast(theme, IMASThemeFamilies)

            If TypeOf theme IsNot IMASThemeFamilies Then
                Throw New InvalidOperationException(
                    "The selected DRAVOLIO app theme does not provide the internal family contract required by Privarex UI controls. " &
                    "Use a Privarex UI-provided theme or a theme derived inside Privarex UI from DRAVOLIOAppThemeBase.")
            End If

            Return familiesTheme
        End Function

    End Class

End Namespace
