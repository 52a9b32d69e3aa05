' Provides tick-based timing for input handling. All readings come from DRAVOLIOTimeProvider, so
' diagnostic overrides apply here too. The elapsed helpers subtract in 64-bit arithmetic and clamp
' the result to the Integer range instead of overflowing.
Option Strict On
Option Explicit On
Option Infer On

Namespace Timing
Friend NotInheritable Class DRAVOLIOInteractionClock
    Private Sub New()
    End Sub

    Friend Shared Function TickCount() As Integer
        Return DRAVOLIOTimeProvider.TickCount()
    End Function

    Friend Shared Function UtcNow() As DateTime
        Return DRAVOLIOTimeProvider.UtcNow()
    End Function

    Friend Shared Function LocalNow() As DateTime
        Return DRAVOLIOTimeProvider.LocalNow()
    End Function

    Friend Shared Function ElapsedMilliseconds(ByVal startTick As Integer, ByVal endTick As Integer) As Integer
        ' Example: start 2147483637 and end -2147483638 (after a tick wrap) give about -4.29
        ' billion, which is clamped to Integer.MinValue.
        Dim elapsed As Long = CLng(endTick) - CLng(startTick)
        If elapsed > Integer.MaxValue Then
            Return Integer.MaxValue
        End If
        If elapsed < Integer.MinValue Then
            Return Integer.MinValue
        End If
        Return CInt(elapsed)
    End Function

    Friend Shared Function ElapsedMillisecondsSince(ByVal startTick As Integer) As Integer
        Return ElapsedMilliseconds(startTick, TickCount())
    End Function

    ''' <summary>
    ''' A negative window is treated as 0, so only an elapsed time of exactly 0 passes. A negative
    ''' elapsed time, such as one produced by a wrap, never passes.
    ''' </summary>
    Friend Shared Function IsWithinWindow(ByVal startTick As Integer, ByVal maxMilliseconds As Integer) As Boolean
        Dim elapsed As Integer = ElapsedMillisecondsSince(startTick)
        Return elapsed >= 0 AndAlso elapsed <= Math.Max(0, maxMilliseconds)
    End Function
End Class
End Namespace
