Imports System
Imports System.Collections.Generic
Imports System.Linq

Namespace Application
    ''' <summary>
    ''' Immutable runtime diagnostics snapshot captured through
    ''' <see cref="DravolioApplication.Diagnostics" />. The snapshot is the public, read-only
    ''' projection of retained Application-level faults, not a debug UI or live binding
    ''' model.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationDiagnosticsSnapshot
        ''' <summary>
        ''' Only library code can build a snapshot. Every count is clamped at zero, so consumers
        ''' never see a negative tally even if a caller passes one.
        ''' </summary>
        Friend Sub New(capturedUtc As DateTimeOffset,
                       retainedFaultCount As Integer,
                       recentFaults As IReadOnlyList(Of DRAVOLIOApplicationDiagnosticsFaultSummary),
                       recoverableCount As Integer,
                       boundaryFailureCount As Integer,
                       criticalStateTransitionCount As Integer,
                       diagnosticOnlyCount As Integer,
                       renderFallbackCount As Integer,
                       inputBoundaryCount As Integer,
                       disposeCleanupCount As Integer,
                       lifecycleBreakingCount As Integer,
                       nativeInteropCount As Integer,
                       fileSystemBoundaryCount As Integer,
                       clipboardBoundaryCount As Integer,
                       textShapingFallbackCount As Integer,
                       diagnosticsDiskLoggingEnabled As Boolean,
                       throwOnSwallowedException As Boolean,
                       throwOnLifecycleBreakingException As Boolean,
                       traceRepeatedBoundaryExceptions As Boolean)
            Me.CapturedUtc = capturedUtc
            ' Clamped independently of RecentFaults, so this count and RecentFaults.Count are not
            ' checked against each other and can differ. For example, -2 becomes 0.
            Me.RetainedFaultCount = Math.Max(0, retainedFaultCount)
            ' A Nothing list becomes an empty array, so after construction RecentFaults can be
            ' read with Count and indexed without a null check.
            Me.RecentFaults = If(recentFaults, Array.Empty(Of DRAVOLIOApplicationDiagnosticsFaultSummary)())
            Me.RecoverableCount = Math.Max(0, recoverableCount)
            Me.BoundaryFailureCount = Math.Max(0, boundaryFailureCount)
            Me.CriticalStateTransitionCount = Math.Max(0, criticalStateTransitionCount)
            Me.DiagnosticOnlyCount = Math.Max(0, diagnosticOnlyCount)
            Me.RenderFallbackCount = Math.Max(0, renderFallbackCount)
            Me.InputBoundaryCount = Math.Max(0, inputBoundaryCount)
            Me.DisposeCleanupCount = Math.Max(0, disposeCleanupCount)
            Me.LifecycleBreakingCount = Math.Max(0, lifecycleBreakingCount)
            Me.NativeInteropCount = Math.Max(0, nativeInteropCount)
            Me.FileSystemBoundaryCount = Math.Max(0, fileSystemBoundaryCount)
            Me.ClipboardBoundaryCount = Math.Max(0, clipboardBoundaryCount)
            Me.TextShapingFallbackCount = Math.Max(0, textShapingFallbackCount)
            ' The four switches are stored values taken at capture time. Changing the runtime
            ' options afterwards does not change an existing snapshot.
            Me.DiagnosticsDiskLoggingEnabled = diagnosticsDiskLoggingEnabled
            Me.ThrowOnSwallowedException = throwOnSwallowedException
            Me.ThrowOnLifecycleBreakingException = throwOnLifecycleBreakingException
            Me.TraceRepeatedBoundaryExceptions = traceRepeatedBoundaryExceptions
        End Sub

        ''' <summary>UTC timestamp when the snapshot was assembled.</summary>
        Public ReadOnly Property CapturedUtc As DateTimeOffset

        ''' <summary>Number of retained Application-level fault records at capture time.</summary>
        Public ReadOnly Property RetainedFaultCount As Integer

        ''' <summary>Read-only projections of the retained fault records.</summary>
        Public ReadOnly Property RecentFaults As IReadOnlyList(Of DRAVOLIOApplicationDiagnosticsFaultSummary)

        ''' <summary>Number of retained recoverable faults.</summary>
        Public ReadOnly Property RecoverableCount As Integer

        ''' <summary>Number of retained boundary-failure diagnostics.</summary>
        Public ReadOnly Property BoundaryFailureCount As Integer

        ''' <summary>Number of retained critical state transition diagnostics.</summary>
        Public ReadOnly Property CriticalStateTransitionCount As Integer

        ''' <summary>Number of retained diagnostic-only notices.</summary>
        Public ReadOnly Property DiagnosticOnlyCount As Integer

        ''' <summary>Number of retained section-unavailable render fallback faults.</summary>
        Public ReadOnly Property RenderFallbackCount As Integer

        ''' <summary>Number of retained input boundary faults.</summary>
        Public ReadOnly Property InputBoundaryCount As Integer

        ''' <summary>Number of retained critical dispose cleanup faults.</summary>
        Public ReadOnly Property DisposeCleanupCount As Integer

        ''' <summary>Number of retained lifecycle-breaking faults.</summary>
        Public ReadOnly Property LifecycleBreakingCount As Integer

        ''' <summary>Number of retained native interop boundary faults.</summary>
        Public ReadOnly Property NativeInteropCount As Integer

        ''' <summary>Number of retained file system boundary faults.</summary>
        Public ReadOnly Property FileSystemBoundaryCount As Integer

        ''' <summary>Number of retained clipboard boundary faults.</summary>
        Public ReadOnly Property ClipboardBoundaryCount As Integer

        ''' <summary>Number of retained text shaping fallback faults.</summary>
        Public ReadOnly Property TextShapingFallbackCount As Integer

        ''' <summary>Whether opt-in diagnostics disk logging was enabled when captured.</summary>
        Public ReadOnly Property DiagnosticsDiskLoggingEnabled As Boolean

        ''' <summary>Whether swallowed exception throw mode was enabled when captured.</summary>
        Public ReadOnly Property ThrowOnSwallowedException As Boolean

        ''' <summary>Whether lifecycle-breaking throw mode was enabled when captured.</summary>
        Public ReadOnly Property ThrowOnLifecycleBreakingException As Boolean

        ''' <summary>Whether repeated boundary-exception test tracing was enabled.</summary>
        Public ReadOnly Property TraceRepeatedBoundaryExceptions As Boolean

        ''' <summary>True when the snapshot contains retained faults.</summary>
        Public ReadOnly Property HasFaults As Boolean
            Get
                ' Based on RetainedFaultCount rather than RecentFaults, so this can be True while
                ' RecentFaults is empty when the caller passed inconsistent values.
                Return RetainedFaultCount > 0
            End Get
        End Property

        ''' <summary>Most recent read-only fault projection, or Nothing when none exists.</summary>
        Public ReadOnly Property MostRecentFault As DRAVOLIOApplicationDiagnosticsFaultSummary
            Get
                ' Takes the last element, so the list is read as oldest first and newest last.
                ' With three entries it returns index 2. An empty list gives Nothing rather than
                ' throwing.
                Return If(RecentFaults Is Nothing OrElse RecentFaults.Count = 0, Nothing, RecentFaults(RecentFaults.Count - 1))
            End Get
        End Property

        ''' <summary>This type is intentionally a read-only snapshot.</summary>
        Public ReadOnly Property IsReadOnlySnapshot As Boolean
            Get
                ' Always True. Consumers can test for a snapshot without a type check.
                Return True
            End Get
        End Property
    End Class
End Namespace
