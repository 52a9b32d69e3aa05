' Runs a self-check of the fault-reporting path used by the tile box and drop-down list consumers,
' and returns a report of what it saw. EvaluateCriticalConsumers saves the exception-silencer
' flags and switches to a non-throwing setup. It resets the fault channel and consumer
' diagnostics, then publishes eleven synthetic faults, one per position of the two parallel
' required lists. It then runs a separate strict-mode probe and takes one snapshot of recent fault
' records. From that snapshot it derives which required contexts and code names were published and
' whether render-fallback and input-boundary records exist. The silencer flags are restored on
' both the success and failure paths.
Imports Privarex.UI.Diagnostics

Namespace Virtualization

    Friend NotInheritable Class DRAVOLIOVirtualizationConsumerDiagnosticsGate
        ''' <summary>
        ''' Eleven method contexts, kept in the same order as RequiredDiagnosticCodes so that
        ''' position N in each list names the same consumer path. PublishSyntheticConsumerFaults
        ''' passes these exact strings, and matching is ordinal and case-sensitive, so renaming one
        ''' here without changing its publish call drops it from the observed list.
        ''' </summary>
        Private Shared ReadOnly RequiredContexts() As String = {"DRAVOLIOTileBox.OnMouseMove", "DRAVOLIOTileBox.OnMouseDown", "DRAVOLIOTileBox.OnMouseUp", "DRAVOLIOTileBox.OnMouseWheel", "DRAVOLIOTileBox.OnMouseLeave", "DRAVOLIOTileBox.OnMouseCancel", "DRAVOLIODropDownListFloatContent.ResolveContext", "DRAVOLIODropDownListFloatContent.CreateScroll", "DRAVOLIODropDownListFloatContent.RequestInvalidate", "DRAVOLIODropDownListFloatContent.RestoreScrollOffset", "DRAVOLIODropDownListFloatContent.EnsureSelectedVisible"}
        ''' <summary>
        ''' Paired by position with RequiredContexts. The report compares codes by their enum
        ''' ToString names, so renaming an enum member changes the expected name.
        ''' </summary>
        Private Shared ReadOnly RequiredDiagnosticCodes() As DRAVOLIOVirtualizationConsumerDiagnosticCode = {DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerMoveFallback, DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerDownFallback, DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerUpFallback, DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxWheelFallback, DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerLeaveFallback, DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerCancelFallback, DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownContextProviderFallback, DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownScrollFactoryFallback, DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownInvalidateFallback, DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownRestoreScrollOffsetFallback, DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownEnsureSelectedVisibleFallback}

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds a report of expected versus observed contexts and codes, plus the strict-mode and
        ''' category flags. Any exception escaping these steps is swallowed as diagnostic-only and
        ''' turned into a failure report.
        ''' </summary>
        Friend Shared Function EvaluateCriticalConsumers() As DRAVOLIOVirtualizationConsumerDiagnosticsReport
            ' The three flags are captured before any change so the Finally block can put the
            ' silencer back exactly as the caller had it.
            Dim oldThrowSwallow As Boolean = DRAVOLIOExceptionSilencer.ThrowOnSwallowedException
            Dim oldThrowLifecycle As Boolean = DRAVOLIOExceptionSilencer.ThrowOnLifecycleBreakingException
            Dim oldRepeatedTrace As Boolean = DRAVOLIOExceptionSilencer.TraceRepeatedBoundaryExceptions
            Try
                ' The arguments follow the order of the captured flags: throw on swallow, throw on
                ' lifecycle, trace repeated. With throw-on-swallow off, the synthetic faults below
                ' are recorded rather than thrown; the strict-mode probe tests the opposite
                ' setting.
                DRAVOLIOExceptionSilencer.ConfigureStrictness(False, False, True)
                ' Both resets run before any synthetic fault is published, so whatever they clear
                ' is gone before this run's records are added.
                DRAVOLIORuntimeFaultChannel.ResetForTests()
                DRAVOLIOVirtualizationConsumerFaultDiagnostics.ResetForTests()
                PublishSyntheticConsumerFaults()
                ' The probe runs before the snapshot is taken, so any record it leaves is
                ' included. Its context is not in RequiredContexts, so that record adds nothing to
                ' the context list or the category flags.
                Dim strictModeThrows As Boolean = ProbeStrictModeThrow()
                Dim snapshot As IReadOnlyList(Of DRAVOLIORuntimeFaultRecord) = DRAVOLIORuntimeFaultChannel.GetRecentFaultsSnapshot()
                Return New DRAVOLIOVirtualizationConsumerDiagnosticsReport(
                    RequiredContexts,
                    ExtractPublishedRequiredContexts(snapshot),
                    RequiredDiagnosticCodeNames(),
                    ExtractPublishedRequiredCodes(snapshot),
                    strictModeThrows,
                    HasCategory(snapshot, DRAVOLIOExceptionHandlingCategory.RenderFallback),
                    HasCategory(snapshot, DRAVOLIOExceptionHandlingCategory.InputBoundary),
                    DRAVOLIOVirtualizationConsumerFaultDiagnostics.GetReport())
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOVirtualizationConsumerDiagnosticsGate) & "." & NameOf(EvaluateCriticalConsumers), NameOf(EvaluateCriticalConsumers))
                ' The expected lists are still filled, so a reader can see what was required. The
                ' observed lists are empty, all three flags are False and the consumer fault
                ' report is Nothing.
                Return New DRAVOLIOVirtualizationConsumerDiagnosticsReport(RequiredContexts, {}, RequiredDiagnosticCodeNames(), {}, False, False, False, Nothing)
            Finally
                ' Runs after the Return value is built, on both paths.
                DRAVOLIOExceptionSilencer.ConfigureStrictness(oldThrowSwallow, oldThrowLifecycle, oldRepeatedTrace)
            End Try
        End Function

        ''' <summary>
        ''' Publishes one synthetic InvalidOperationException per required pair. The six tile box
        ''' pointer paths use SwallowRenderFallback, the drop-down context provider uses
        ''' SwallowRecoverable, and the other four drop-down paths use SwallowInputBoundary.
        ''' </summary>
        Private Shared Sub PublishSyntheticConsumerFaults()
            DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowRenderFallback(New InvalidOperationException("Synthetic TileBox hover fallback diagnostics probe."), DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerMoveFallback, "DRAVOLIOTileBox", "DRAVOLIOTileBox.OnMouseMove", Nothing, NameOf(PublishSyntheticConsumerFaults))
            DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowRenderFallback(New InvalidOperationException("Synthetic TileBox mouse-down fallback diagnostics probe."), DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerDownFallback, "DRAVOLIOTileBox", "DRAVOLIOTileBox.OnMouseDown", Nothing, NameOf(PublishSyntheticConsumerFaults))
            DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowRenderFallback(New InvalidOperationException("Synthetic TileBox mouse-up fallback diagnostics probe."), DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerUpFallback, "DRAVOLIOTileBox", "DRAVOLIOTileBox.OnMouseUp", Nothing, NameOf(PublishSyntheticConsumerFaults))
            DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowRenderFallback(New InvalidOperationException("Synthetic TileBox wheel fallback diagnostics probe."), DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxWheelFallback, "DRAVOLIOTileBox", "DRAVOLIOTileBox.OnMouseWheel", Nothing, NameOf(PublishSyntheticConsumerFaults))
            DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowRenderFallback(New InvalidOperationException("Synthetic TileBox leave fallback diagnostics probe."), DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerLeaveFallback, "DRAVOLIOTileBox", "DRAVOLIOTileBox.OnMouseLeave", Nothing, NameOf(PublishSyntheticConsumerFaults))
            DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowRenderFallback(New InvalidOperationException("Synthetic TileBox cancel fallback diagnostics probe."), DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerCancelFallback, "DRAVOLIOTileBox", "DRAVOLIOTileBox.OnMouseCancel", Nothing, NameOf(PublishSyntheticConsumerFaults))
            DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowRecoverable(New InvalidOperationException("Synthetic DropDown context-provider diagnostics probe."), DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownContextProviderFallback, "DRAVOLIODropDownListFloatContent", "DRAVOLIODropDownListFloatContent.ResolveContext", Nothing, NameOf(PublishSyntheticConsumerFaults))
            DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowInputBoundary(New InvalidOperationException("Synthetic DropDown scroll-factory diagnostics probe."), DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownScrollFactoryFallback, "DRAVOLIODropDownListFloatContent", "DRAVOLIODropDownListFloatContent.CreateScroll", Nothing, NameOf(PublishSyntheticConsumerFaults))
            DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowInputBoundary(New InvalidOperationException("Synthetic DropDown invalidate diagnostics probe."), DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownInvalidateFallback, "DRAVOLIODropDownListFloatContent", "DRAVOLIODropDownListFloatContent.RequestInvalidate", Nothing, NameOf(PublishSyntheticConsumerFaults))
            DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowInputBoundary(New InvalidOperationException("Synthetic DropDown restore-scroll-offset diagnostics probe."), DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownRestoreScrollOffsetFallback, "DRAVOLIODropDownListFloatContent", "DRAVOLIODropDownListFloatContent.RestoreScrollOffset", Nothing, NameOf(PublishSyntheticConsumerFaults))
            DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowInputBoundary(New InvalidOperationException("Synthetic DropDown ensure-selected-visible diagnostics probe."), DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownEnsureSelectedVisibleFallback, "DRAVOLIODropDownListFloatContent", "DRAVOLIODropDownListFloatContent.EnsureSelectedVisible", Nothing, NameOf(PublishSyntheticConsumerFaults))
        End Sub

        ''' <summary>
        ''' Returns True only when the swallow call, under a scope that requests throw-on-swallow,
        ''' throws an InvalidOperationException whose InnerException is also an
        ''' InvalidOperationException. If nothing throws, the result is False. Any other exception
        ''' type is not caught here, so EvaluateCriticalConsumers falls into its failure report.
        ''' </summary>
        Private Shared Function ProbeStrictModeThrow() As Boolean
            Try
                ' The scope arguments are throw on swallow, no lifecycle throw, and repeated
                ' tracing on. The scope is disposed at End Using even when the call inside throws.
                Using New DRAVOLIORuntimeFaultStrictModeScope(True, False, True)
                    DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowInputBoundary(New InvalidOperationException("Synthetic strict-mode swallowed input-boundary probe."), DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownInvalidateFallback, "DRAVOLIODropDownListFloatContent", NameOf(DRAVOLIOVirtualizationConsumerDiagnosticsGate) & ".StrictModeProbe", Nothing, NameOf(ProbeStrictModeThrow))
                End Using
            Catch ex As InvalidOperationException
                Return ex.InnerException IsNot Nothing AndAlso TypeOf ex.InnerException Is InvalidOperationException
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Lists each required context found in the snapshot once, in order of first appearance; a
        ''' null snapshot or null records add nothing. Example: contexts OnMouseDown, OnMouseDown,
        ''' StrictModeProbe yield only the OnMouseDown entry.
        ''' </summary>
        Private Shared Function ExtractPublishedRequiredContexts(ByVal snapshot As IReadOnlyList(Of DRAVOLIORuntimeFaultRecord)) As List(Of String)
            Dim result As New List(Of String)()
            If snapshot Is Nothing Then
                Return result
            End If
            For Each record As DRAVOLIORuntimeFaultRecord In snapshot
                If record Is Nothing Then Continue For
                If ContainsRequiredContext(record.Context) AndAlso Not result.Contains(record.Context) Then
                    result.Add(record.Context)
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Same walk and de-duplication as ExtractPublishedRequiredContexts, but the value taken is
        ''' the code name embedded in each record's context.
        ''' </summary>
        Private Shared Function ExtractPublishedRequiredCodes(ByVal snapshot As IReadOnlyList(Of DRAVOLIORuntimeFaultRecord)) As List(Of String)
            Dim result As New List(Of String)()
            If snapshot Is Nothing Then
                Return result
            End If
            For Each record As DRAVOLIORuntimeFaultRecord In snapshot
                If record Is Nothing Then Continue For
                Dim codeName As String = ExtractConsumerDiagnosticCode(record)
                If ContainsRequiredDiagnosticCode(codeName) AndAlso Not result.Contains(codeName) Then
                    result.Add(codeName)
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Returns the text after the fixed prefix, or an empty string when the context is blank or
        ''' lacks that prefix (ordinal, so a case difference fails). Example:
        ''' Virtualization.ConsumerHelperFault.TileBoxWheelFallback gives TileBoxWheelFallback,
        ''' while DRAVOLIOTileBox.OnMouseWheel gives an empty string.
        ''' </summary>
        Private Shared Function ExtractConsumerDiagnosticCode(ByVal record As DRAVOLIORuntimeFaultRecord) As String
            If record Is Nothing OrElse String.IsNullOrWhiteSpace(record.Context) Then Return String.Empty
            If Not record.Context.StartsWith("Virtualization.ConsumerHelperFault.", StringComparison.Ordinal) Then Return String.Empty
            Return record.Context.Substring("Virtualization.ConsumerHelperFault.".Length)
        End Function

        Private Shared Function ContainsRequiredContext(ByVal context As String) As Boolean
            If String.IsNullOrWhiteSpace(context) Then Return False
            For Each required As String In RequiredContexts
                If String.Equals(context, required, StringComparison.Ordinal) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Only exact, case-sensitive enum member names match. The empty string from
        ''' ExtractConsumerDiagnosticCode is rejected before the loop.
        ''' </summary>
        Private Shared Function ContainsRequiredDiagnosticCode(ByVal codeName As String) As Boolean
            If String.IsNullOrWhiteSpace(codeName) Then Return False
            For Each required As DRAVOLIOVirtualizationConsumerDiagnosticCode In RequiredDiagnosticCodes
                If String.Equals(codeName, required.ToString(), StringComparison.Ordinal) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Builds a new array on each call, in RequiredDiagnosticCodes order, so the shared enum
        ''' array is never handed out.
        ''' </summary>
        Private Shared Function RequiredDiagnosticCodeNames() As String()
            Dim names(RequiredDiagnosticCodes.Length - 1) As String
            For index As Integer = 0 To RequiredDiagnosticCodes.Length - 1
                names(index) = RequiredDiagnosticCodes(index).ToString()
            Next
            Return names
        End Function

        ''' <summary>
        ''' True when at least one record has both a required context and the given category;
        ''' records from other contexts are ignored.
        ''' </summary>
        Private Shared Function HasCategory(ByVal snapshot As IReadOnlyList(Of DRAVOLIORuntimeFaultRecord), ByVal category As DRAVOLIOExceptionHandlingCategory) As Boolean
            If snapshot Is Nothing Then Return False
            For Each record As DRAVOLIORuntimeFaultRecord In snapshot
                If record IsNot Nothing AndAlso ContainsRequiredContext(record.Context) AndAlso record.Category = category Then Return True
            Next
            Return False
        End Function

    End Class

End Namespace
