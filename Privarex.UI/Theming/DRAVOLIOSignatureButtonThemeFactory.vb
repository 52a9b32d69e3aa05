Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Builds the button family theme from the DRAVOLIO and Tal signature recipes of one
    ''' foundation.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSignatureButtonThemeFactory

        Private Sub New()
        End Sub

        Friend Shared Function Create(foundation As IMASThemeFoundation) As IMASButtonTheme
            If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

            Return New ButtonTheme(
                DRAVOLIOSignatureButtonThemeRecipeFactory.Create(foundation, DRAVOLIOSignatureButtonRecipeKind.Dravolio),
                DRAVOLIOSignatureButtonThemeRecipeFactory.Create(foundation, DRAVOLIOSignatureButtonRecipeKind.Tal))
        End Function

    End Class
End Namespace
