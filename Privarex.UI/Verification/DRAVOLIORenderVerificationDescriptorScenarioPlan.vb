Option Strict On
Option Explicit On

Namespace Verification

    ''' <summary>
    ''' The planned render-verification scenario of one component descriptor: its scenario id,
    ''' display name and the descriptor facts carried as "Key=Value" tags.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationDescriptorScenarioPlan

        Friend Sub New(scenarioId As String, displayName As String, tags As IEnumerable(Of String))
            Me.ScenarioId = If(scenarioId, String.Empty).Trim()
            Me.DisplayName = If(displayName, String.Empty).Trim()
            Me.Tags = If(tags, Array.Empty(Of String)()).ToArray()
        End Sub

        Friend ReadOnly Property ScenarioId As String
        Friend ReadOnly Property DisplayName As String
        Friend ReadOnly Property Tags As IReadOnlyList(Of String)

    End Class

End Namespace
