Option Strict On
Option Explicit On

Imports System.Diagnostics

Namespace Performance

    ''' <summary>
    ''' Times one interactive scenario. Up to TargetMs passes, up to WarningMs warns, slower fails.
    ''' The budget follows the usual response limits: 100 ms feels instant and 250 ms still
    ''' feels direct; loading and theme switching get twice that.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceScenarioHarness

        Private Const InteractionTargetMs As Double = 100.0R
        Private Const InteractionWarningMs As Double = 250.0R

        Private Sub New()
        End Sub

        ''' <summary>Runs the action once and judges its duration. An exception from the action propagates.</summary>
        Friend Shared Function Run(kind As DRAVOLIOPerformanceScenarioKind, name As String, action As Action) As DRAVOLIOPerformanceScenarioResult
            If action Is Nothing Then Throw New ArgumentNullException(NameOf(action))
            Dim factor As Double = If(kind = DRAVOLIOPerformanceScenarioKind.FileExplorerLoad OrElse kind = DRAVOLIOPerformanceScenarioKind.ThemeSwitch, 2.0R, 1.0R)
            Dim targetMs As Double = InteractionTargetMs * factor
            Dim warningMs As Double = InteractionWarningMs * factor

            Dim watch As Stopwatch = Stopwatch.StartNew()
            action()
            watch.Stop()
            Dim elapsedMs As Double = watch.Elapsed.TotalMilliseconds

            Dim verdict As DRAVOLIOPerformanceScenarioVerdict
            If elapsedMs <= targetMs Then
                verdict = DRAVOLIOPerformanceScenarioVerdict.Pass
            ElseIf elapsedMs <= warningMs Then
                verdict = DRAVOLIOPerformanceScenarioVerdict.Warning
            Else
                verdict = DRAVOLIOPerformanceScenarioVerdict.Fail
            End If
            Return New DRAVOLIOPerformanceScenarioResult(kind, name, elapsedMs, targetMs, warningMs, verdict)
        End Function

    End Class

End Namespace
