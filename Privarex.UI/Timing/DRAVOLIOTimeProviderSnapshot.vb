' Stores six readings as given, except that the UTC value's Kind is forced. IsStructurallyValid
' checks only the timestamp fields.
Option Strict On
Option Explicit On
Option Infer On

Namespace Timing
''' <summary>
''' Immutable record of the clock readings taken by DRAVOLIOTimeProvider.CaptureSnapshot.
''' </summary>
Friend NotInheritable Class DRAVOLIOTimeProviderSnapshot
    Friend Sub New(ByVal localNow As DateTime,
                   ByVal utcNow As DateTime,
                   ByVal tickCount As Integer,
                   ByVal timestamp As Long,
                   ByVal timestampFrequency As Long,
                   ByVal hasDiagnosticOverride As Boolean)
        Me.LocalNow = localNow
        ' Kind is forced to Utc whatever the incoming value says, matching DRAVOLIOTimeProvider.UtcNow.
        Me.UtcNow = DateTime.SpecifyKind(utcNow, DateTimeKind.Utc)
        Me.TickCount = tickCount
        Me.Timestamp = timestamp
        Me.TimestampFrequency = timestampFrequency
        Me.HasDiagnosticOverride = hasDiagnosticOverride
    End Sub

    Friend ReadOnly Property LocalNow As DateTime

    Friend ReadOnly Property UtcNow As DateTime

    Friend ReadOnly Property TickCount As Integer

    Friend ReadOnly Property Timestamp As Long

    Friend ReadOnly Property TimestampFrequency As Long

    Friend ReadOnly Property HasDiagnosticOverride As Boolean

    Friend ReadOnly Property IsStructurallyValid As Boolean
        Get
            ' Timestamps from DRAVOLIOTimeProvider are already clamped to non-negative values. The
            ' check matters for values passed straight to the constructor, and for the frequency,
            ' which must be positive to scale ticks.
            Return Me.TimestampFrequency > 0L AndAlso Not Me.Timestamp < 0L
        End Get
    End Property
End Class
End Namespace
