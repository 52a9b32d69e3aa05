' Serves as the central static source of local time, UTC time, tick count and high-resolution
' timestamps. Each reading goes through a replaceable delegate, so diagnostics can install fixed
' or scripted clocks. InstallDiagnosticOverride returns the state it replaced, and
' RestoreProviderState puts that state back. One lock guards the four delegates and the override
' depth. Each Invoke helper copies its delegate under the lock and calls it after releasing the
' lock. CaptureSnapshot gathers one reading of each kind into a DRAVOLIOTimeProviderSnapshot.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Diagnostics

Namespace Timing
Friend NotInheritable Class DRAVOLIOTimeProvider
    Private Sub New()
    End Sub

    Private Shared ReadOnly s_syncRoot As New Object()
    ''' <summary>
    ''' Counts nested overrides. Restore sets it from the saved state rather than decrementing, so
    ''' nested installs return to the defaults only when they are restored in reverse order.
    ''' </summary>
    Private Shared _overrideDepth As Integer
    Private Shared _localNowProvider As Func(Of DateTime) = Function() DateTime.Now
    Private Shared _utcNowProvider As Func(Of DateTime) = Function() DateTime.UtcNow
    Private Shared _tickCountProvider As Func(Of Integer) = Function() Environment.TickCount
    Private Shared _timestampProvider As Func(Of Long) = Function() Stopwatch.GetTimestamp()

    ''' <summary>
    ''' Holds the four delegates together with the depth, so that restoring brings back both at
    ''' once.
    ''' </summary>
    Friend NotInheritable Class ProviderState
        Friend Sub New(ByVal localNowProvider As Func(Of DateTime),
                       ByVal utcNowProvider As Func(Of DateTime),
                       ByVal tickCountProvider As Func(Of Integer),
                       ByVal timestampProvider As Func(Of Long),
                       ByVal overrideDepth As Integer)
            Me.LocalNowProvider = localNowProvider
            Me.UtcNowProvider = utcNowProvider
            Me.TickCountProvider = tickCountProvider
            Me.TimestampProvider = timestampProvider
            Me.OverrideDepth = overrideDepth
        End Sub

        Friend ReadOnly Property LocalNowProvider As Func(Of DateTime)

        Friend ReadOnly Property UtcNowProvider As Func(Of DateTime)

        Friend ReadOnly Property TickCountProvider As Func(Of Integer)

        Friend ReadOnly Property TimestampProvider As Func(Of Long)

        Friend ReadOnly Property OverrideDepth As Integer
    End Class

    Friend Shared Function LocalNow() As DateTime
        Return InvokeLocalNowProvider()
    End Function

    Friend Shared Function UtcNow() As DateTime
        ' Only the Kind is changed, not the value. An override that returns a Local or Unspecified
        ' time is labelled Utc without conversion.
        Return DateTime.SpecifyKind(InvokeUtcNowProvider(), DateTimeKind.Utc)
    End Function

    Friend Shared Function UtcNowOffset() As DateTimeOffset
        Return New DateTimeOffset(UtcNow(), TimeSpan.Zero)
    End Function

    Friend Shared Function TickCount() As Integer
        Return InvokeTickCountProvider()
    End Function

    Friend Shared Function Timestamp() As Long
        Dim rawTimestamp As Long = InvokeTimestampProvider()
        ' A negative timestamp becomes 0, which ElapsedMilliseconds treats as having no start.
        If rawTimestamp < 0L Then
            Return 0L
        End If
        Return rawTimestamp
    End Function

    Friend Shared ReadOnly Property TimestampFrequency As Long
        Get
            ' The frequency is not overridable, so overridden timestamps are still scaled by the
            ' real Stopwatch frequency.
            Return Stopwatch.Frequency
        End Get
    End Property

    Friend Shared Function ElapsedMilliseconds(ByVal startTimestamp As Long) As Double
        Return ElapsedMilliseconds(startTimestamp, Timestamp())
    End Function

    Friend Shared Function ElapsedMilliseconds(ByVal startTimestamp As Long, ByVal endTimestamp As Long) As Double
        ' Returns 0 when the start is unset, or when the end is not later than the start, so the
        ' result is never negative.
        If startTimestamp <= 0L OrElse endTimestamp <= startTimestamp Then
            Return 0
        End If

        ' Example: at a frequency of 10,000,000, a difference of 25,000,000 gives 2500 ms.
        Return CDbl(endTimestamp - startTimestamp) * 1000.0 / CDbl(TimestampFrequency)
    End Function

    Friend Shared Function CaptureSnapshot() As DRAVOLIOTimeProviderSnapshot
        ' The readings are taken by separate calls, so with real clocks they come from slightly
        ' different instants.
        Return New DRAVOLIOTimeProviderSnapshot(LocalNow(), UtcNow(), TickCount(), Timestamp(), TimestampFrequency, HasDiagnosticOverride())
    End Function

    Friend Shared Function HasDiagnosticOverride() As Boolean
        SyncLock s_syncRoot
            Return _overrideDepth > 0
        End SyncLock
    End Function

    Friend Shared Function CaptureProviderState() As ProviderState
        SyncLock s_syncRoot
            Return New ProviderState(_localNowProvider, _utcNowProvider, _tickCountProvider, _timestampProvider, _overrideDepth)
        End SyncLock
    End Function

    Friend Shared Function InstallDiagnosticOverride(ByVal localNowProvider As Func(Of DateTime),
                                                    ByVal utcNowProvider As Func(Of DateTime),
                                                    ByVal tickCountProvider As Func(Of Integer),
                                                    ByVal timestampProvider As Func(Of Long)) As ProviderState
        ' The previous state is captured inside the same lock as the install, so no other install
        ' can slip in between.
        SyncLock s_syncRoot
            Dim previous As ProviderState = CaptureProviderStateLocked()
            ' A Nothing argument installs the real clock for that reading. It still counts as an
            ' override for the depth.
            _localNowProvider = If(localNowProvider, Function() DateTime.Now)
            _utcNowProvider = If(utcNowProvider, Function() DateTime.UtcNow)
            _tickCountProvider = If(tickCountProvider, Function() Environment.TickCount)
            _timestampProvider = If(timestampProvider, Function() Stopwatch.GetTimestamp())
            _overrideDepth += 1
            Return previous
        End SyncLock
    End Function

    Friend Shared Sub RestoreProviderState(ByVal state As ProviderState)
        ' A Nothing state leaves the current providers and depth untouched.
        If state Is Nothing Then
            Return
        End If

        SyncLock s_syncRoot
            _localNowProvider = If(state.LocalNowProvider, Function() DateTime.Now)
            _utcNowProvider = If(state.UtcNowProvider, Function() DateTime.UtcNow)
            _tickCountProvider = If(state.TickCountProvider, Function() Environment.TickCount)
            _timestampProvider = If(state.TimestampProvider, Function() Stopwatch.GetTimestamp())
            ' A negative saved depth is clamped to 0.
            _overrideDepth = Math.Max(0, state.OverrideDepth)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads the shared fields without locking, so callers must already hold s_syncRoot.
    ''' </summary>
    Private Shared Function CaptureProviderStateLocked() As ProviderState
        Return New ProviderState(_localNowProvider, _utcNowProvider, _tickCountProvider, _timestampProvider, _overrideDepth)
    End Function

    Private Shared Function InvokeLocalNowProvider() As DateTime
        Dim provider As Func(Of DateTime)
        ' Only the delegate copy happens under the lock, so a slow override does not block other
        ' readers.
        SyncLock s_syncRoot
            provider = _localNowProvider
        End SyncLock

        Return provider.Invoke()
    End Function

    Private Shared Function InvokeUtcNowProvider() As DateTime
        Dim provider As Func(Of DateTime)
        SyncLock s_syncRoot
            provider = _utcNowProvider
        End SyncLock

        Return provider.Invoke()
    End Function

    Private Shared Function InvokeTickCountProvider() As Integer
        Dim provider As Func(Of Integer)
        SyncLock s_syncRoot
            provider = _tickCountProvider
        End SyncLock

        Return provider.Invoke()
    End Function

    Private Shared Function InvokeTimestampProvider() As Long
        Dim provider As Func(Of Long)
        SyncLock s_syncRoot
            provider = _timestampProvider
        End SyncLock

        Return provider.Invoke()
    End Function
End Class
End Namespace
