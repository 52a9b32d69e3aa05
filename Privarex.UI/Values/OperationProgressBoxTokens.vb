Imports SkiaSharp

Namespace Values

    ''' <summary>
    ''' Recommended outer size (dip) of the operation progress box.
    ''' </summary>
    Friend NotInheritable Class OperationProgressBoxTokens

        Friend Shared ReadOnly DefaultSize As New SKSize(420.0F, 132.0F)

        Private Sub New()
        End Sub

    End Class

End Namespace
