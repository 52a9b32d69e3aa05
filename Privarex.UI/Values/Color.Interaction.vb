Imports SkiaSharp

Namespace Values.Color

    ''' <summary>
    ''' Theme-independent fallback interaction colours.
    ''' </summary>
    Friend NotInheritable Class Interaction
        Private Sub New()
        End Sub

        ''' <summary>A soft translucent blue hover fill.</summary>
        Friend Shared ReadOnly HoverSoftFill As SKColor = New SKColor(96, 140, 196, 28)

        ''' <summary>An opaque red for error and danger states.</summary>
        Friend Shared ReadOnly DangerTint As SKColor = New SKColor(204, 58, 58, 255)
    End Class

End Namespace
