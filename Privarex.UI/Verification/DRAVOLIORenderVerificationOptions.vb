Option Strict On
Option Explicit On

Namespace Verification

    ''' <summary>
    ''' Options of one render-verification run. Without diff settings the run compares strictly.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationOptions

        Friend Sub New(baselineMode As DRAVOLIORenderBaselineMode, diffSettings As DRAVOLIORenderDiffSettings)
            Me.BaselineMode = baselineMode
            Me.DiffSettings = If(diffSettings, DRAVOLIORenderDiffSettings.Strict)
        End Sub

        Friend ReadOnly Property BaselineMode As DRAVOLIORenderBaselineMode
        Friend ReadOnly Property DiffSettings As DRAVOLIORenderDiffSettings

    End Class

End Namespace
