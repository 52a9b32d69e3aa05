Option Strict On
Option Explicit On

Namespace Verification

    ''' <summary>
    ''' A PNG written by the baseline store: the scenario, the file path and the SHA-256 hash of
    ''' the file's bytes (lowercase hex).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderSnapshotResult

        Friend Sub New(scenario As DRAVOLIORenderVerificationScenario, path As String, hash As String)
            Me.Scenario = scenario
            Me.Path = If(path, String.Empty)
            Me.Hash = If(hash, String.Empty)
        End Sub

        Friend ReadOnly Property Scenario As DRAVOLIORenderVerificationScenario
        Friend ReadOnly Property Path As String
        Friend ReadOnly Property Hash As String

    End Class

End Namespace
