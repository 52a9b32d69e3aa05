Imports SkiaSharp

Namespace Values.Color

    ''' <summary>
    ''' Theme-independent fallback accent colours.
    ''' </summary>
    Friend NotInheritable Class Accent
        Private Sub New()
        End Sub

        Friend Shared ReadOnly Accent2 As SKColor = New SKColor(72, 120, 190, 255)
    End Class

End Namespace
