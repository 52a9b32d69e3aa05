Imports SkiaSharp

Namespace Values.Color

    ''' <summary>
    ''' Theme-independent fallback border colours.
    ''' </summary>
    Friend NotInheritable Class Borders
        Private Sub New()
        End Sub

        Friend Shared ReadOnly BorderOuter As SKColor = New SKColor(188, 198, 212, 255)
        ''' <summary>A translucent white inner highlight.</summary>
        Friend Shared ReadOnly BorderInner_Secondary As SKColor = New SKColor(255, 255, 255, 140)
    End Class

End Namespace
