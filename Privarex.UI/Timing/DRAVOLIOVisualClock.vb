' Forwards time readings to DRAVOLIOTimeProvider and adds clamps for frame deltas and pulse
' intervals. This keeps animation steps bounded when frames arrive late, early or without a usable
' previous timestamp.
Option Strict On
Option Explicit On
Option Infer On

Namespace Timing
''' <summary>
''' Clock for drawing and animation timing. It reads DRAVOLIOTimeProvider, so diagnostic overrides apply
''' here too.
''' </summary>
Friend NotInheritable Class DRAVOLIOVisualClock
    Private Sub New()
    End Sub

    Friend Shared Function UtcNow() As DateTime
        Return DRAVOLIOTimeProvider.UtcNow()
    End Function

    Friend Shared Function Timestamp() As Long
        Return DRAVOLIOTimeProvider.Timestamp()
    End Function

    Friend Shared Function ElapsedMilliseconds(ByVal startTimestamp As Long) As Double
        Return DRAVOLIOTimeProvider.ElapsedMilliseconds(startTimestamp)
    End Function

    Friend Shared Function ElapsedMilliseconds(ByVal startTimestamp As Long, ByVal endTimestamp As Long) As Double
        Return DRAVOLIOTimeProvider.ElapsedMilliseconds(startTimestamp, endTimestamp)
    End Function

    Friend Shared Function NormalizeFrameDeltaMs(ByVal deltaMs As Integer) As Integer
        ' Limits the delta to the range 0 to 1000 ms. Example: -5 becomes 0 and 1500 becomes 1000.
        If deltaMs < 0 Then
            Return 0
        End If
        If deltaMs > 1000 Then
            Return 1000
        End If
        Return deltaMs
    End Function

    Friend Shared Function ClampHostFrameDeltaMs(ByVal deltaMs As Integer) As Integer
        ' Limits the delta to the range 1 to 64 ms, so a frame never advances by zero. Example: 0
        ' becomes 1 and 100 becomes 64.
        If deltaMs <= 0 Then
            Return 1
        End If
        If deltaMs > 64 Then
            Return 64
        End If
        Return deltaMs
    End Function

    Friend Shared Function TimestampDeltaMilliseconds(ByVal previousTimestamp As Long, ByVal currentTimestamp As Long) As Integer
        ' With no usable previous timestamp, or a timestamp that has not advanced, the delta falls
        ' back to 16 ms.
        If previousTimestamp <= 0L OrElse currentTimestamp <= previousTimestamp Then
            Return 16
        End If

        ' CInt rounds to the nearest whole number. Example: 16.6 ms gives 17, and 250 ms is
        ' clamped to 64.
        Return ClampHostFrameDeltaMs(CInt(ElapsedMilliseconds(previousTimestamp, currentTimestamp)))
    End Function

    Friend Shared Function NormalizeVisualPulseIntervalMs(ByVal intervalMs As Integer) As Integer
        ' Limits the interval to the range 1 to 1000 ms. Example: 0 becomes 1 and 5000 becomes
        ' 1000.
        If intervalMs < 1 Then
            Return 1
        End If
        If intervalMs > 1000 Then
            Return 1000
        End If
        Return intervalMs
    End Function
End Class
End Namespace
