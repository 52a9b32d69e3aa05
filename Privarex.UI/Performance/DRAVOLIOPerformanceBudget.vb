Option Strict On
Option Explicit On

Namespace Performance

    ''' <summary>
    ''' A time budget in milliseconds: a measurement at or above WarningMs is slow.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceBudget

        ''' <summary>
        ''' Values are stored as given. Only the name is trimmed, and Nothing is read as an empty
        ''' string.
        ''' </summary>
        Friend Sub New(kind As DRAVOLIOPerformanceBudgetKind, name As String, targetMs As Double, warningMs As Double)
            Me.Kind = kind
            Me.Name = If(name, String.Empty).Trim()
            Me.TargetMs = targetMs
            Me.WarningMs = warningMs
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOPerformanceBudgetKind
        Friend ReadOnly Property Name As String
        Friend ReadOnly Property TargetMs As Double
        Friend ReadOnly Property WarningMs As Double

        ''' <summary>
        ''' Only WarningMs decides here and TargetMs plays no part. With the frame budget's 33.3 ms
        ''' limit, 33.3 counts as slow and 33.29 does not.
        ''' </summary>
        Friend Function IsSlow(elapsedMs As Double) As Boolean
            Return elapsedMs >= WarningMs
        End Function

    End Class

End Namespace
