Option Strict On
Option Explicit On

Namespace Controls

    ''' <summary>
    ''' Runs a fixed set of probes against the scalability policy and reports failures as error
    ''' details.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOControlsLayerScalabilityAudit

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Runs all nine probes in sequence and never stops at a failure, so one call collects
        ''' every problem. Each failing probe adds exactly one error and one detail line, so
        ''' errorCount always equals the number of failure details.
        ''' </summary>
        Friend Shared Function VerifyCurrent() As DRAVOLIOControlsLayerScalabilityAuditReport
            Dim details As New List(Of String)()
            Dim errorCount As Integer = 0
            Dim probeCount As Integer = 0

            ' Each probe increments the count whether or not it passes, so a full run always
            ' reports nine probes.
            probeCount += 1
            ' This probe reads the policy's four threshold values directly, so it checks how the
            ' thresholds are set rather than how any count is classified.
            If Not ThresholdsAreOrdered() Then
                errorCount += 1
                details.Add(
                    "DRAVOLIOControlsLayer.Scalability.ThresholdOrder: " &
                    "retained direct-control thresholds must be warning < supported stress " &
                    "< large repeated content < unsupported bulk.")
            End If

            probeCount += 1
            ' 1000 is the inclusive upper edge of the supported stress range.
            If Not DRAVOLIOControlsLayerScalabilityPolicy.IsSupportedRetainedStressCount(1000) Then
                errorCount += 1
                details.Add(
                    "DRAVOLIOControlsLayer.Scalability.StressCount: 1k retained direct controls must remain the " &
                    "bounded stress proof, not a virtualization claim.")
            End If

            probeCount += 1
            ' Both this probe and the blocking probe below use 10000. A run passes only when the
            ' policy classifies 10000 as large repeated content and also blocks mutation at that
            ' count.
            If Not DRAVOLIOControlsLayerScalabilityPolicy.IsLargeRepeatedContentScale(10000) Then
                errorCount += 1
                details.Add(
                    "DRAVOLIOControlsLayer.Scalability.LargeScale: 10k repeated content must be classified as " &
                    "virtualized/data-owner scale.")
            End If

            probeCount += 1
            ' This checks only that 100000 counts as unsupported bulk. It does not check whether
            ' the same count is also reported as large repeated content.
            If Not DRAVOLIOControlsLayerScalabilityPolicy.IsUnsupportedBulkDirectControlsCount(100000) Then
                errorCount += 1
                details.Add(
                    "DRAVOLIOControlsLayer.Scalability.UnsupportedBulk: 100k direct controls must never be " &
                    "presented as a retained ControlsLayer target.")
            End If

            probeCount += 1
            ' 10000 is used so the detail is non-empty and carries the misuse code.
            Dim guidance As String = DRAVOLIOControlsLayerScalabilityPolicy.BuildDiagnosticDetail(10000)
            ' The three name checks use ordinal, case-sensitive matching, and IndexOf returning -1
            ' means the name is absent. OrElse stops at the first missing name, so one detail is
            ' added however many names are missing.
            If guidance.IndexOf("DRAVOLIOVirtualizedItemsSystem", StringComparison.Ordinal) < 0 OrElse
               guidance.IndexOf("DRAVOLIODataGrid", StringComparison.Ordinal) < 0 OrElse
               guidance.IndexOf("DRAVOLIOListView", StringComparison.Ordinal) < 0 Then
                errorCount += 1
                details.Add(
                    "DRAVOLIOControlsLayer.Scalability.Guidance: large direct-control guidance must point to " &
                    "DRAVOLIOVirtualizedItemsSystem-backed data/list owners.")
            End If

            probeCount += 1
            Dim summary As String = DRAVOLIOControlsLayerScalabilityPolicy.BuildOwnershipSummary()
            ' Unlike the guidance probe, these checks ignore case. For example, a summary saying
            ' "Retained" or "1K" still passes.
            If summary.IndexOf("retained", StringComparison.OrdinalIgnoreCase) < 0 OrElse
               summary.IndexOf("1k", StringComparison.OrdinalIgnoreCase) < 0 OrElse
               summary.IndexOf("10k/100k", StringComparison.OrdinalIgnoreCase) < 0 Then
                errorCount += 1
                details.Add(
                    "DRAVOLIOControlsLayer.Scalability.Summary: ownership summary must state retained traversal " &
                    "and 1k vs 10k/100k boundaries.")
            End If

            probeCount += 1
            ' This probe and the next one pin the blocking boundary at exactly 10000.
            If DRAVOLIOControlsLayerScalabilityPolicy.ShouldBlockBeforeRetainedDirectMutation(9999) Then
                errorCount += 1
                details.Add(
                    "DRAVOLIOControlsLayer.Scalability.PreMutationBoundary: one direct root below the 10k " &
                    "large-content boundary must not be blocked.")
            End If

            probeCount += 1
            If Not DRAVOLIOControlsLayerScalabilityPolicy.ShouldBlockBeforeRetainedDirectMutation(10000) Then
                errorCount += 1
                details.Add(
                    "DRAVOLIOControlsLayer.Scalability.PreMutationBoundary: 10k direct roots must be blocked " &
                    "before ControlsLayer mutation.")
            End If

            probeCount += 1
            ' A bulk-scale count must still produce the pre-mutation block text.
            Dim blockDetail As String = DRAVOLIOControlsLayerScalabilityPolicy.BuildMutationBlockedDetail(100000)
            ' This probe mixes matching rules. The action marker and the virtualization name must
            ' match exactly with ordinal comparison, while "10k/100k" may appear in any case.
            If blockDetail.IndexOf("Action=BlockedBeforeControlsLayerMutation", StringComparison.Ordinal) < 0 OrElse
               blockDetail.IndexOf("DRAVOLIOVirtualizedItemsSystem", StringComparison.Ordinal) < 0 OrElse
               blockDetail.IndexOf("10k/100k", StringComparison.OrdinalIgnoreCase) < 0 Then
                errorCount += 1
                details.Add(
                    "DRAVOLIOControlsLayer.Scalability.BlockDetail: 100k direct-control misuse must produce a " &
                    "pre-mutation virtualization diagnostic.")
            End If

            ' On a clean run the summary becomes the only detail, so the report always has at
            ' least one detail.
            If details.Count = 0 Then details.Add(DRAVOLIOControlsLayerScalabilityPolicy.BuildOwnershipSummary())

            ' A caller can tell a clean run because errorCount is zero. Checking the details alone
            ' does not show this, since the list is never empty.
            Return New DRAVOLIOControlsLayerScalabilityAuditReport(probeCount, errorCount, details)
        End Function

        ''' <summary>
        ''' The comparisons are strict, so two equal thresholds fail this probe.
        ''' </summary>
        Private Shared Function ThresholdsAreOrdered() As Boolean
            ' AndAlso compares only adjacent pairs and stops at the first pair out of order.
            ' Because strict less-than is transitive, three passing comparisons prove all four
            ' values are in increasing order.
            Return _
                DRAVOLIOControlsLayerScalabilityPolicy.RetainedDirectControlsWarningThreshold <
                DRAVOLIOControlsLayerScalabilityPolicy.RetainedDirectControlsSupportedStressCount AndAlso
                DRAVOLIOControlsLayerScalabilityPolicy.RetainedDirectControlsSupportedStressCount <
                DRAVOLIOControlsLayerScalabilityPolicy.LargeRepeatedContentThreshold AndAlso
                DRAVOLIOControlsLayerScalabilityPolicy.LargeRepeatedContentThreshold <
                DRAVOLIOControlsLayerScalabilityPolicy.UnsupportedBulkDirectControlsCount
        End Function

    End Class

End Namespace
