Option Strict On
Option Explicit On

Namespace Verification

    ''' <summary>
    ''' How two captures are compared: a pixel differs when any channel moves by more than
    ''' ChannelTolerance, and a comparison passes while the share of differing pixels stays at or
    ''' below MaxDifferentPixelRatio.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderDiffSettings

        Private Shared ReadOnly _strict As New DRAVOLIORenderDiffSettings(0, 0.0R)

        Friend Sub New(channelTolerance As Integer, maxDifferentPixelRatio As Double)
            Me.ChannelTolerance = Math.Max(0, Math.Min(255, channelTolerance))
            Me.MaxDifferentPixelRatio = If(Double.IsNaN(maxDifferentPixelRatio), 0.0R, Math.Max(0.0R, Math.Min(1.0R, maxDifferentPixelRatio)))
        End Sub

        ''' <summary>Every channel of every pixel must match exactly.</summary>
        Friend Shared ReadOnly Property Strict As DRAVOLIORenderDiffSettings
            Get
                Return _strict
            End Get
        End Property

        Friend ReadOnly Property ChannelTolerance As Integer
        Friend ReadOnly Property MaxDifferentPixelRatio As Double

    End Class

End Namespace
