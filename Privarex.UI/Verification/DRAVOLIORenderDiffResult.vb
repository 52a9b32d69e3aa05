Option Strict On
Option Explicit On

Namespace Verification

    ''' <summary>
    ''' The comparison of one scenario's capture with its approved baseline. Counts are clamped at
    ''' zero and the channel delta to 0–255.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderDiffResult

        ''' <summary>
        ''' Scenario and outcome are stored as given. The numbers are clamped: a delta of 300
        ''' becomes 255 and a pixelCount of -1 becomes 0. Null settings fall back to Strict, and a
        ''' null message becomes an empty string.
        ''' </summary>
        Friend Sub New(scenario As DRAVOLIORenderVerificationScenario, outcome As DRAVOLIORenderVerificationOutcome, pixelCount As Integer, differentPixelCount As Integer, maxChannelDelta As Integer, settings As DRAVOLIORenderDiffSettings, message As String)
            Me.Scenario = scenario
            Me.Outcome = outcome
            Me.PixelCount = Math.Max(0, pixelCount)
            Me.DifferentPixelCount = Math.Max(0, differentPixelCount)
            Me.MaxChannelDelta = Math.Max(0, Math.Min(255, maxChannelDelta))
            Me.Settings = If(settings, DRAVOLIORenderDiffSettings.Strict)
            Me.Message = If(message, String.Empty).Trim()
        End Sub

        Friend ReadOnly Property Scenario As DRAVOLIORenderVerificationScenario
        Friend ReadOnly Property Outcome As DRAVOLIORenderVerificationOutcome
        Friend ReadOnly Property PixelCount As Integer
        Friend ReadOnly Property DifferentPixelCount As Integer
        Friend ReadOnly Property MaxChannelDelta As Integer
        Friend ReadOnly Property Settings As DRAVOLIORenderDiffSettings
        Friend ReadOnly Property Message As String

        ''' <summary>Differing pixels over all pixels; 0 when there are no pixels.</summary>
        Friend ReadOnly Property DifferenceRatio As Double
            Get
                ' For example, 50 differing pixels out of 2000 gives 0.025, which is the value the
                ' comparer checks against the settings' MaxDifferentPixelRatio.
                Return If(PixelCount = 0, 0.0R, DifferentPixelCount / PixelCount)
            End Get
        End Property

        ''' <summary>
        ''' This reads only Outcome and recomputes nothing from the counts. Invalid and Failed both
        ''' give False.
        ''' </summary>
        Friend ReadOnly Property Passed As Boolean
            Get
                Return Outcome = DRAVOLIORenderVerificationOutcome.Passed
            End Get
        End Property

    End Class

End Namespace
