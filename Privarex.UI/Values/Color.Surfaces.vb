Imports SkiaSharp

Namespace Values.Color

    ''' <summary>
    ''' Theme-independent fallback surface gradients, grouped by surface type.
    ''' </summary>
    Friend NotInheritable Class Surfaces
        Private Sub New()
        End Sub

        Friend NotInheritable Class Type
            Private Sub New()
            End Sub

            ''' <summary>The default cool light surface, lightest at the top.</summary>
            Friend NotInheritable Class [Default]
                Private Sub New()
                End Sub

                Friend Shared ReadOnly SurfaceTop As SKColor = New SKColor(250, 252, 255, 255)
                Friend Shared ReadOnly SurfaceMid As SKColor = New SKColor(243, 246, 250, 255)
                Friend Shared ReadOnly SurfaceBot As SKColor = New SKColor(234, 239, 245, 255)
            End Class
        End Class
    End Class

End Namespace
