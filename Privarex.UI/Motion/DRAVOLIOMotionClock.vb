Imports Privarex.UI.Timing

Namespace Motion

''' <summary>
''' Motion-owned delta normalization that delegates to the central visual clock.
''' </summary>
Friend NotInheritable Class DRAVOLIOMotionClock

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Uses the visual clock's normalization so motion deltas follow the same rule.
    ''' </summary>
    Friend Shared Function NormalizeDeltaMs(deltaMs As Integer) As Integer
        Return DRAVOLIOVisualClock.NormalizeFrameDeltaMs(deltaMs)
    End Function

End Class

End Namespace
