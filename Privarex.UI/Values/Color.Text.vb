Imports SkiaSharp

Namespace Values.Color

    ''' <summary>
    ''' Theme-independent fallback text colours, from strongest to weakest.
    ''' </summary>
    Friend NotInheritable Class Text
        Private Sub New()
        End Sub

        Friend Shared ReadOnly Primary As SKColor = New SKColor(30, 38, 52, 255)
        Friend Shared ReadOnly Secondary As SKColor = New SKColor(78, 90, 108, 255)
        Friend Shared ReadOnly Muted As SKColor = New SKColor(120, 132, 150, 255)
    End Class

End Namespace
