' Drives the real render, input and lifecycle swallow helpers of DRAVOLIOExceptionSilencer and
' checks both what they publish and how they behave under strict switches. The first pass runs all
' three probes with strictness off and looks each one up in DRAVOLIORuntimeFaultChannel by exact
' context to compare its severity and category. It then confirms that the silencer's three
' strictness switches read as they did before. The second pass enables render or lifecycle
' strictness in separate scopes and expects each helper to throw an InvalidOperationException that
' wraps the original exception. EvaluateFindings runs the non-strict pass first, so its baseline
' switch values are read before any strict scope opens.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Diagnostics

Namespace Quality
''' <summary>
''' Runtime-fault validation for the repaired render/input/lifecycle catch sites.
''' The gate keeps the real boundary helper classification intact and proves that
''' developer-mode strictness is opt-in instead of mutating default behavior.
'''
''' Runtime fault record example:
''' context=DRAVOLIORuntimeFaultCatchSiteClassificationGate.InputProbe,
''' severity=BoundaryFailure, category=InputBoundary.
'''
''' Release out-of-gate handling:
''' Leave this gate enabled permanently in release regression runs to prove that
''' the render/input/lifecycle boundary helpers still own their repaired catch-site
''' classification instead of regressing back to silent behavior or default-fatal mode.
''' </summary>
Friend NotInheritable Class DRAVOLIORuntimeFaultCatchSiteClassificationGate
    ''' <summary>
    ''' Each probe has its own context so AssertPublished can tell the three records apart. The
    ''' strict pass appends ".Strict", so its records cannot equal these contexts in the exact-match
    ''' search.
    ''' </summary>
    Private Const RenderProbeContext As String = "DRAVOLIORuntimeFaultCatchSiteClassificationGate.RenderProbe"
    Private Const InputProbeContext As String = "DRAVOLIORuntimeFaultCatchSiteClassificationGate.InputProbe"
    Private Const LifecycleProbeContext As String = "DRAVOLIORuntimeFaultCatchSiteClassificationGate.LifecycleProbe"

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Return EvaluateFindings().Count = 0
    End Function

    Friend Shared Function EvaluateFindings() As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)
        Dim findings As New System.Collections.Generic.List(Of DRAVOLIOCommercialReadinessFinding)

        ValidateRealBoundaryProbes(findings)
        ValidateStrictModeAgainstRealBoundaryHelpers(findings)

        Return findings
    End Function

    ''' <summary>
    ''' The three switches are captured before any scope opens, so a leaked change can be detected
    ''' and undone afterwards.
    ''' </summary>
    Private Shared Sub ValidateRealBoundaryProbes(ByVal findings As System.Collections.Generic.List(Of DRAVOLIOCommercialReadinessFinding))
        Dim previousThrowOnSwallowedException As Boolean = DRAVOLIOExceptionSilencer.ThrowOnSwallowedException
        Dim previousThrowOnLifecycleBreakingException As Boolean = DRAVOLIOExceptionSilencer.ThrowOnLifecycleBreakingException
        Dim previousTraceRepeatedBoundaryExceptions As Boolean = DRAVOLIOExceptionSilencer.TraceRepeatedBoundaryExceptions

        Try
            ' All three probes share one all-False scope, and if any helper throws, the remaining
            ' probes are skipped. In that case the switches are restored through
            ' ConfigureStrictness and CatchSiteRuntimeProbe is reported without consulting the
            ' channel.
            Using New DRAVOLIORuntimeFaultStrictModeScope(False, False, False)
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(
                    New System.InvalidOperationException("Real render fallback catch-site probe."),
                    RenderProbeContext)
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    New System.ArgumentException("Real input boundary catch-site probe."),
                    InputProbeContext)
                DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(
                    New System.ApplicationException("Real lifecycle-breaking catch-site probe."),
                    LifecycleProbeContext)
            End Using
        Catch ex As System.Exception
            DRAVOLIOExceptionSilencer.ConfigureStrictness(
                previousThrowOnSwallowedException,
                previousThrowOnLifecycleBreakingException,
                previousTraceRepeatedBoundaryExceptions)
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="runtime-faults",
                checkName:="CatchSiteRuntimeProbe",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Real catch-site runtime probes threw unexpectedly: " & ex.GetType().FullName))
            Return
        End Try

        ' One read of the channel serves all three lookups, and each lookup adds its own findings
        ' independently of the others.
        Dim records As System.Collections.Generic.IReadOnlyList(Of DRAVOLIORuntimeFaultRecord) = DRAVOLIORuntimeFaultChannel.GetRecentFaultsSnapshot()
        AssertPublished(records, RenderProbeContext, DRAVOLIOExceptionSeverity.Recoverable, DRAVOLIOExceptionHandlingCategory.RenderFallback, findings)
        AssertPublished(records, InputProbeContext, DRAVOLIOExceptionSeverity.BoundaryFailure, DRAVOLIOExceptionHandlingCategory.InputBoundary, findings)
        AssertPublished(records, LifecycleProbeContext, DRAVOLIOExceptionSeverity.CriticalStateTransition, DRAVOLIOExceptionHandlingCategory.LifecycleBreaking, findings)

        ' Compares the switches after the scope has been disposed with the captured values. Any
        ' difference is put back before reporting, so later checks and gates do not run under
        ' altered strictness.
        If DRAVOLIOExceptionSilencer.ThrowOnSwallowedException <> previousThrowOnSwallowedException OrElse
           DRAVOLIOExceptionSilencer.ThrowOnLifecycleBreakingException <> previousThrowOnLifecycleBreakingException OrElse
           DRAVOLIOExceptionSilencer.TraceRepeatedBoundaryExceptions <> previousTraceRepeatedBoundaryExceptions Then
            DRAVOLIOExceptionSilencer.ConfigureStrictness(
                previousThrowOnSwallowedException,
                previousThrowOnLifecycleBreakingException,
                previousTraceRepeatedBoundaryExceptions)
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="runtime-faults",
                checkName:="CatchSiteStrictnessRestore",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Real catch-site runtime probes leaked strictness switches."))
        End If
    End Sub

    ''' <summary>
    ''' Each strict probe runs in its own scope: render with the first and third flags set,
    ''' lifecycle with only the second. A probe passes only when its helper throws an
    ''' InvalidOperationException wrapping the original exception type. For example, a render helper
    ''' that returns normally leaves renderStrictFailFast False and yields one "did not fail fast"
    ''' finding. One that throws InvalidOperationException with no inner exception yields both the
    ''' wrapped-exception finding and that final finding.
    ''' </summary>
    Private Shared Sub ValidateStrictModeAgainstRealBoundaryHelpers(ByVal findings As System.Collections.Generic.List(Of DRAVOLIOCommercialReadinessFinding))
        Dim renderStrictFailFast As Boolean = False
        Dim lifecycleStrictFailFast As Boolean = False

        ' An exception of any other type from the helper lands in this outer catch and is reported
        ' as a failed probe. The flag stays False, so the final check adds a second finding.
        Try
            Using New DRAVOLIORuntimeFaultStrictModeScope(True, False, True)
                Try
                    DRAVOLIOExceptionSilencer.SwallowRenderFallback(
                        New System.InvalidOperationException("Strict render catch-site probe."),
                        RenderProbeContext & ".Strict")
                Catch ex As System.InvalidOperationException
                    renderStrictFailFast = ex.InnerException IsNot Nothing AndAlso
                                           TypeOf ex.InnerException Is System.InvalidOperationException
                    If Not renderStrictFailFast Then
                        findings.Add(New DRAVOLIOCommercialReadinessFinding(
                            subsystem:="runtime-faults",
                            checkName:="CatchSiteStrictRender",
                            severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                            message:="Render strict-mode catch-site probe threw without the expected wrapped InvalidOperationException."))
                    End If
                End Try
            End Using
        Catch ex As System.Exception
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="runtime-faults",
                checkName:="CatchSiteStrictRender",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Render strict-mode catch-site probe failed: " & ex.GetType().FullName))
        End Try

        Try
            Using New DRAVOLIORuntimeFaultStrictModeScope(False, True, False)
                Try
                    DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(
                        New System.ApplicationException("Strict lifecycle catch-site probe."),
                        LifecycleProbeContext & ".Strict")
                Catch ex As System.InvalidOperationException
                    ' The lifecycle probe starts from an ApplicationException, so only an
                    ' InvalidOperationException wrapping an ApplicationException counts as
                    ' fail-fast here.
                    lifecycleStrictFailFast = ex.InnerException IsNot Nothing AndAlso
                                              TypeOf ex.InnerException Is System.ApplicationException
                    If Not lifecycleStrictFailFast Then
                        findings.Add(New DRAVOLIOCommercialReadinessFinding(
                            subsystem:="runtime-faults",
                            checkName:="CatchSiteStrictLifecycle",
                            severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                            message:="Lifecycle strict-mode catch-site probe threw without the expected wrapped ApplicationException."))
                    End If
                End Try
            End Using
        Catch ex As System.Exception
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="runtime-faults",
                checkName:="CatchSiteStrictLifecycle",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Lifecycle strict-mode catch-site probe failed: " & ex.GetType().FullName))
        End Try

        ' These final checks also catch helpers that returned without throwing, a case neither
        ' catch block sees.
        If Not renderStrictFailFast Then
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="runtime-faults",
                checkName:="CatchSiteStrictRender",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Strict mode did not fail fast through the real render fallback helper."))
        End If

        If Not lifecycleStrictFailFast Then
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="runtime-faults",
                checkName:="CatchSiteStrictLifecycle",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Lifecycle-only strict mode did not fail fast through the real lifecycle helper."))
        End If
    End Sub

    ''' <summary>
    ''' Scans the records from the last index to the first and judges only the first record whose
    ''' context matches exactly, so a record later in the list outweighs older ones from repeated
    ''' runs. A mismatch names both pairs, as in "reached the channel with
    ''' Recoverable/RenderFallback instead of BoundaryFailure/InputBoundary.", and a blank type name
    ''' or message adds a separate summary finding. With no match at all, the probe is reported as
    ''' not reaching the channel.
    ''' </summary>
    Private Shared Sub AssertPublished(
        ByVal records As System.Collections.Generic.IReadOnlyList(Of DRAVOLIORuntimeFaultRecord),
        ByVal context As String,
        ByVal expectedSeverity As DRAVOLIOExceptionSeverity,
        ByVal expectedCategory As DRAVOLIOExceptionHandlingCategory,
        ByVal findings As System.Collections.Generic.List(Of DRAVOLIOCommercialReadinessFinding))
        If records Is Nothing Then
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="runtime-faults",
                checkName:="CatchSiteRuntimeChannel",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Runtime fault channel returned Nothing while validating catch-site classification."))
            Return
        End If

        For index As Integer = records.Count - 1 To 0 Step -1
            Dim record As DRAVOLIORuntimeFaultRecord = records(index)
            If record Is Nothing Then
                Continue For
            End If

            If String.Equals(record.Context, context, System.StringComparison.Ordinal) Then
                If record.Severity <> expectedSeverity OrElse record.Category <> expectedCategory Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        subsystem:="runtime-faults",
                        checkName:="CatchSiteRuntimeClassification",
                        severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        message:="Catch-site runtime probe " & context & " reached the channel with " &
                            record.Severity.ToString() & "/" & record.Category.ToString() &
                            " instead of " & expectedSeverity.ToString() & "/" & expectedCategory.ToString() & "."))
                End If

                If String.IsNullOrWhiteSpace(record.ExceptionTypeName) OrElse String.IsNullOrWhiteSpace(record.Message) Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        subsystem:="runtime-faults",
                        checkName:="CatchSiteRuntimeSummary",
                        severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        message:="Catch-site runtime probe " & context & " reached the channel without exception summary data."))
                End If

                Return
            End If
        Next

        findings.Add(New DRAVOLIOCommercialReadinessFinding(
            subsystem:="runtime-faults",
            checkName:="CatchSiteRuntimeVisibility",
            severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
            message:="Catch-site runtime probe " & context & " did not reach the retained runtime fault channel."))
    End Sub
End Class
End Namespace
