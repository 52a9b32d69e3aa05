Option Strict On
Option Explicit On

Imports System.ComponentModel

Namespace Verification

    ''' <summary>
    ''' One progress report of a render-verification run. Percent is the given percentage clamped
    ''' to 0–100, or, when none was given (NaN), the share of completed scenarios.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public NotInheritable Class DRAVOLIORenderVerificationProgressInfo

        ''' <summary>
        ''' Negative counts are clamped to zero, and Nothing texts become empty strings before
        ''' trimming, so every string property is non-null.
        ''' </summary>
        Friend Sub New(completedScenarios As Integer, totalScenarios As Integer, statusText As String, currentTarget As String, currentScenario As String, percentOverride As Double)
            Me.CompletedScenarios = Math.Max(0, completedScenarios)
            Me.TotalScenarios = Math.Max(0, totalScenarios)
            Me.StatusText = If(statusText, String.Empty).Trim()
            Me.CurrentTarget = If(currentTarget, String.Empty).Trim()
            Me.CurrentScenario = If(currentScenario, String.Empty).Trim()
            Dim percent As Double = percentOverride
            ' NaN is the only "no override" signal. Any other value is used as given and clamped
            ' below, so positive infinity reads as 100 and negative infinity as 0.
            If Double.IsNaN(percent) Then
                ' The guard for a zero total keeps 0/0 from producing NaN, which the clamp would
                ' pass through. For example, 3 of 8 scenarios gives 37.5, and 10 of 8 gives 125,
                ' which the clamp cuts to 100.
                percent = If(Me.TotalScenarios = 0, 0.0R, 100.0R * Me.CompletedScenarios / Me.TotalScenarios)
            End If
            Me.Percent = Math.Max(0.0R, Math.Min(100.0R, percent))
        End Sub

        Public ReadOnly Property CompletedScenarios As Integer
        Public ReadOnly Property TotalScenarios As Integer
        Public ReadOnly Property StatusText As String
        Public ReadOnly Property CurrentTarget As String
        Public ReadOnly Property CurrentScenario As String
        Public ReadOnly Property Percent As Double

    End Class

End Namespace
