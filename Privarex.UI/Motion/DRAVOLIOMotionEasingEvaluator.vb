' Maps linear progress to eased progress for each easing kind, after first clamping the input into
' 0 to 1. Every curve maps 0 to 0 and 1 to 1.
Namespace Motion

''' <summary>
''' Pure easing evaluator used by the motion playback frame pipeline.
''' </summary>
Friend NotInheritable Class DRAVOLIOMotionEasingEvaluator

    Private Sub New()
    End Sub

    Friend Shared Function Evaluate(
            easing As DRAVOLIOMotionEasing,
            progress As Single) As Single
        Dim value As Single = Clamp01(progress)

        Select Case easing
            Case DRAVOLIOMotionEasing.Linear
                Return value
            Case DRAVOLIOMotionEasing.Decelerate
                Return 1.0F - CSng(Math.Pow(1.0F - value, 3.0))
            Case DRAVOLIOMotionEasing.Accelerate
                Return value * value * value
            Case DRAVOLIOMotionEasing.Emphasized
                ' Emphasized is cubic ease-in-out; both halves give 0.5 at the midpoint. For
                ' example, 0.25 gives 4×0.015625 = 0.0625, and 0.75 gives inv 0.5 and 1 − 0.125/2
                ' = 0.9375.
                If value < 0.5F Then
                    Return 4.0F * value * value * value
                End If

                Dim inv As Single = (-2.0F * value) + 2.0F
                Return 1.0F - (inv * inv * inv) / 2.0F
            Case Else
                Return value * value * (3.0F - (2.0F * value))
        End Select
    End Function

    Friend Shared Function Clamp01(value As Single) As Single
        ' NaN and both infinities return 0, so even positive infinity returns 0, not 1.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
            Return 0.0F
        End If

        If value < 0.0F Then
            Return 0.0F
        End If

        If value > 1.0F Then
            Return 1.0F
        End If

        Return value
    End Function

End Class

End Namespace
