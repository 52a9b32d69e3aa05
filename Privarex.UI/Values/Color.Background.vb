Imports SkiaSharp

Namespace Values.Color

    ''' <summary>
    ''' Theme-independent fallback background colours, grouped by background type.
    ''' </summary>
    Friend NotInheritable Class Background
        Private Sub New()
        End Sub

        Friend NotInheritable Class Type
            Private Sub New()
            End Sub

            ''' <summary>The default cool background: light base, tint, wash and accent.</summary>
            Friend NotInheritable Class [Default]
                Private Sub New()
                End Sub

                Friend Shared ReadOnly ColdLight1 As SKColor = New SKColor(236, 242, 250, 255)
                Friend Shared ReadOnly ColdTint As SKColor = New SKColor(214, 226, 242, 255)
                Friend Shared ReadOnly WashBase As SKColor = New SKColor(244, 247, 251, 255)
                Friend Shared ReadOnly ColdAccent As SKColor = New SKColor(96, 140, 196, 255)
            End Class
        End Class
    End Class

End Namespace
