' Acts as a pass/fail gate that checks ten render failures reported under one context appear as
' ten separate fault records with rising occurrence counts, not folded into one. Passes saves the
' silencer's three strictness flags, sets them for the probe, and restores them in Finally
' whatever the outcome. The probe clears the fault channel, reports the failures through the
' render-failure diagnostics, then filters the recent-fault snapshot by context and category.
Imports System.Globalization
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host

Namespace Quality

''' <summary>
''' Commercial gate: repeated live render faults must remain visible as distinct issue occurrences.
''' </summary>
Friend NotInheritable Class DRAVOLIORepeatedRenderFaultDiagnosticsGate

    Private Const RepeatCount As Integer = 10
    Private Const ProbeContext As String = "DRAVOLIORepeatedRenderFaultDiagnosticsGate.RenderStage"

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Dim previousThrowOnSwallowedException As Boolean = DRAVOLIOExceptionSilencer.ThrowOnSwallowedException
        Dim previousThrowOnLifecycleBreakingException As Boolean = DRAVOLIOExceptionSilencer.ThrowOnLifecycleBreakingException
        Dim previousTraceRepeatedBoundaryExceptions As Boolean = DRAVOLIOExceptionSilencer.TraceRepeatedBoundaryExceptions

        Try
            ' In the argument order used by the restore below, this clears both throw flags and
            ' turns on repeated-boundary tracing while the probe runs.
            DRAVOLIOExceptionSilencer.ConfigureStrictness(False, False, True)
            Return ProbeRepeatedRenderFailuresPublishEveryOccurrence()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                                                       "DRAVOLIORepeatedRenderFaultDiagnosticsGate",
                                                       "Passes")
            Return False
        Finally
            DRAVOLIOExceptionSilencer.ConfigureStrictness(previousThrowOnSwallowedException,
                                                     previousThrowOnLifecycleBreakingException,
                                                     previousTraceRepeatedBoundaryExceptions)
        End Try
    End Function

    Private Shared Function ProbeRepeatedRenderFailuresPublishEveryOccurrence() As Boolean
        ' Cleared first so that records left by earlier activity with the same context cannot be
        ' counted.
        DRAVOLIORuntimeFaultChannel.ResetForTests()

        ' Each message ends with its step number, 1 to 10, formatted with the invariant culture,
        ' so the ten exceptions differ only in that suffix.
        For renderStep As Integer = 1 To RepeatCount
            DRAVOLIOSkiaHostRenderFailureDiagnostics.Report(ProbeContext,
                                                       New InvalidOperationException("Synthetic repeated render-stage failure " & _
                renderStep.ToString(CultureInfo.InvariantCulture)))
        Next

        Dim faults As System.Collections.Generic.IReadOnlyList(Of DRAVOLIORuntimeFaultRecord) = DRAVOLIORuntimeFaultChannel.GetRecentFaultsSnapshot()
        Dim matchingCount As Integer = 0
        Dim firstOccurrenceCount As Integer = 0
        Dim maxOccurrenceCount As Integer = 0
        Dim firstFault As DRAVOLIORuntimeFaultRecord = Nothing
        Dim lastFault As DRAVOLIORuntimeFaultRecord = Nothing

        For Each fault As DRAVOLIORuntimeFaultRecord In faults
            ' Context must match exactly with an ordinal comparison, and the category must be
            ' RenderFallback. The first and last records follow the snapshot's enumeration order.
            If fault Is Nothing OrElse Not fault.Context.Equals(ProbeContext, StringComparison.Ordinal) OrElse
               fault.Category <> DRAVOLIOExceptionHandlingCategory.RenderFallback Then
                Continue For
            End If

            matchingCount += 1

            If firstFault Is Nothing Then
                firstFault = fault
                firstOccurrenceCount = fault.OccurrenceCount
            End If

            lastFault = fault
            maxOccurrenceCount = Math.Max(maxOccurrenceCount, fault.OccurrenceCount)
        Next

        ' Example: ten records with counts 1 to 10 pass, since 10 - 1 = 9 and 10 is the maximum,
        ' while a single merged record fails the count of ten. With RepeatCount set to 1, the last
        ' condition could never hold.
        Return matchingCount = RepeatCount AndAlso
               firstFault IsNot Nothing AndAlso
               lastFault IsNot Nothing AndAlso
               maxOccurrenceCount = lastFault.OccurrenceCount AndAlso
               (lastFault.OccurrenceCount - firstOccurrenceCount) = (RepeatCount - 1) AndAlso
               lastFault.OccurrenceCount > firstOccurrenceCount
    End Function

End Class

End Namespace
