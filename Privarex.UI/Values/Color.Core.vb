Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Values.Color
    ''' <summary>
    ''' Theme-independent core colours: the shadow base, plain transparency and the ink used for
    ''' fallback borders.
    ''' </summary>
    Friend NotInheritable Class Core
        Private Sub New()
        End Sub

        ''' <summary>Opaque cool near-black; shadow painters apply their own alpha.</summary>
        Friend Shared ReadOnly ShadowBase As SKColor = New SKColor(12, 18, 28, 255)

        Friend Shared ReadOnly Transparent As SKColor = SKColors.Transparent

        ''' <summary>Opaque dark ink; fallbacks draw it at a low alpha.</summary>
        Friend Shared ReadOnly Ink As SKColor = New SKColor(22, 28, 38, 255)
    End Class
End Namespace
