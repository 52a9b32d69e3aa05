' Checks that each virtualization consumer in a shared-controller stage has a matching dispatcher
' and lifecycle contract, and packages the outcome as a report. Evaluate walks the consumer
' bindings, looks each one up by id in the gate's fixed table and records an Error finding for
' every missing or incomplete contract. The report receives the input bindings, the whole fixed
' table and those findings. Its IsReady combines the absence of Error findings with two
' cross-checks that match bindings to table entries again by id. EvaluateCurrentConsumers runs the
' same path over the consumer catalog's current bindings.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Virtualization

    ''' <summary>
    ''' Read-only snapshot of one evaluation; the readiness properties recompute from the stored
    ''' lists on each access rather than caching a result.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationConsumerLifecycleReport
        Private ReadOnly _bindings As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOVirtualizationConsumerBinding)
        Private ReadOnly _lifecycleBindings As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOVirtualizationConsumerLifecycleBinding)
        Private ReadOnly _findings As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)

        ''' <summary>
        ''' All three sequences are handled the same way: Nothing becomes an empty sequence, null
        ''' elements are dropped, and the rest is copied into an array before being wrapped
        ''' read-only. Because of the copy, later changes to the caller's collections do not alter
        ''' the report, and the members below can read elements without guarding against nulls.
        ''' </summary>
        Friend Sub New(ByVal bindings As System.Collections.Generic.IEnumerable(Of DRAVOLIOVirtualizationConsumerBinding), ByVal lifecycleBindings As System.Collections.Generic.IEnumerable(Of DRAVOLIOVirtualizationConsumerLifecycleBinding), ByVal findings As System.Collections.Generic.IEnumerable(Of DRAVOLIOVirtualizationReadinessFinding))
            Dim items As System.Collections.Generic.IEnumerable(Of DRAVOLIOVirtualizationConsumerBinding) = bindings
            If (bindings Is Nothing) Then
                items = System.Linq.Enumerable.Empty(Of DRAVOLIOVirtualizationConsumerBinding)()
            End If
            Me._bindings = New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIOVirtualizationConsumerBinding)(System.Linq.Enumerable.ToArray(Of DRAVOLIOVirtualizationConsumerBinding)(System.Linq.Enumerable.Where(Of DRAVOLIOVirtualizationConsumerBinding)(items, Function(binding) binding IsNot Nothing)))
            Dim lists As System.Collections.Generic.IEnumerable(Of DRAVOLIOVirtualizationConsumerLifecycleBinding) = lifecycleBindings
            If (lifecycleBindings Is Nothing) Then
                lists = System.Linq.Enumerable.Empty(Of DRAVOLIOVirtualizationConsumerLifecycleBinding)()
            End If
            Me._lifecycleBindings = New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIOVirtualizationConsumerLifecycleBinding)(System.Linq.Enumerable.ToArray(Of DRAVOLIOVirtualizationConsumerLifecycleBinding)(System.Linq.Enumerable.Where(Of DRAVOLIOVirtualizationConsumerLifecycleBinding)(lists, Function(binding) binding IsNot Nothing)))
            Dim items2 As System.Collections.Generic.IEnumerable(Of DRAVOLIOVirtualizationReadinessFinding) = findings
            If (findings Is Nothing) Then
                items2 = System.Linq.Enumerable.Empty(Of DRAVOLIOVirtualizationReadinessFinding)()
            End If
            Me._findings = New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIOVirtualizationReadinessFinding)(System.Linq.Enumerable.ToArray(Of DRAVOLIOVirtualizationReadinessFinding)(System.Linq.Enumerable.Where(Of DRAVOLIOVirtualizationReadinessFinding)(items2, Function(finding) finding IsNot Nothing)))
        End Sub

        Friend ReadOnly Property Bindings As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOVirtualizationConsumerBinding)
            Get
                Return Me._bindings
            End Get
        End Property

        Friend ReadOnly Property LifecycleBindings As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOVirtualizationConsumerLifecycleBinding)
            Get
                Return Me._lifecycleBindings
            End Get
        End Property

        Friend ReadOnly Property Findings As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)
            Get
                Return Me._findings
            End Get
        End Property

        ''' <summary>
        ''' Counts table entries, not evaluated consumers, so for a report built by Evaluate this is
        ''' the size of the gate's fixed table, seven, whatever bindings were passed in.
        ''' </summary>
        Friend ReadOnly Property GovernedConsumerCount As Integer
            Get
                Return Me._lifecycleBindings.Count
            End Get
        End Property

        ''' <summary>
        ''' Counts entries that use the control-runtime dispatcher and demand both the official
        ''' dispatcher and runtime-unbind cancellation; an entry missing either requirement is not
        ''' counted.
        ''' </summary>
        Friend ReadOnly Property ActiveControlRuntimeDispatcherConsumerCount As Integer
            Get
                Return Me.CountLifecycleBindings(Function(binding) ((binding.IsControlRuntimeDispatcher AndAlso binding.RequiresOfficialDispatcher) AndAlso binding.RequiresRuntimeUnbindCancellation))
            End Get
        End Property

        ''' <summary>
        ''' Float-session counterpart of the count above, pairing the float-session dispatcher with
        ''' owner-detach cancellation instead of runtime unbind.
        ''' </summary>
        Friend ReadOnly Property FloatSessionDispatcherConsumerCount As Integer
            Get
                Return Me.CountLifecycleBindings(Function(binding) ((binding.IsFloatSessionDispatcher AndAlso binding.RequiresOfficialDispatcher) AndAlso binding.RequiresOwnerDetachCancellation))
            End Get
        End Property

        Friend ReadOnly Property ComposedChildLifecycleConsumerCount As Integer
            Get
                Return Me.CountLifecycleBindings(Function(binding) (binding.RequiresComposedChildLifecycleProof AndAlso binding.IsComposedDispatcher))
            End Get
        End Property

        ''' <summary>
        ''' Looks only at bindings in the ActiveSharedControllerConsumer stage and returns False
        ''' when there are none, so a report without active consumers cannot be ready. Each active
        ''' binding needs a lifecycle entry with the same id that is ready and does not require
        ''' composed child proof; the first failure ends the loop.
        ''' </summary>
        Friend ReadOnly Property AllActiveConsumersHaveOfficialDispatcherLifecycle As Boolean
            Get
                Dim consumerBindings As DRAVOLIOVirtualizationConsumerBinding() = System.Linq.Enumerable.ToArray(Of DRAVOLIOVirtualizationConsumerBinding)(System.Linq.Enumerable.Where(Of DRAVOLIOVirtualizationConsumerBinding)(Me._bindings, Function(binding) ((binding IsNot Nothing) AndAlso (binding.Stage = DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer))))
                If (consumerBindings.Length = 0) Then
                    Return False
                End If
                Dim consumerBinding As DRAVOLIOVirtualizationConsumerBinding
                For Each consumerBinding In consumerBindings
                    Dim lifecycleBinding As DRAVOLIOVirtualizationConsumerLifecycleBinding = Me.FindLifecycleBinding(consumerBinding.Id)
                    If ((lifecycleBinding Is Nothing) OrElse Not lifecycleBinding.IsReady) Then
                        Return False
                    End If
                    ' An active consumer whose contract is of the composed-child kind is rejected,
                    ' which keeps the active and composed groups apart.
                    If (lifecycleBinding.RequiresComposedChildLifecycleProof) Then
                        Return False
                    End If
                Next
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Same shape for the ComposedSharedControllerConsumer stage, except the entry must require
        ''' composed child proof. An empty group also returns False, so a composed consumer has to
        ''' be among the evaluated bindings for IsReady to be True.
        ''' </summary>
        Friend ReadOnly Property AllComposedConsumersHaveChildLifecycleProof As Boolean
            Get
                Dim composedBindings As DRAVOLIOVirtualizationConsumerBinding() = System.Linq.Enumerable.ToArray(Of DRAVOLIOVirtualizationConsumerBinding)(System.Linq.Enumerable.Where(Of DRAVOLIOVirtualizationConsumerBinding)(Me._bindings, Function(binding) ((binding IsNot Nothing) AndAlso (binding.Stage = DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer))))
                If (composedBindings.Length = 0) Then
                    Return False
                End If
                Dim composedBinding As DRAVOLIOVirtualizationConsumerBinding
                For Each composedBinding In composedBindings
                    Dim lifecycleBinding As DRAVOLIOVirtualizationConsumerLifecycleBinding = Me.FindLifecycleBinding(composedBinding.Id)
                    If (((lifecycleBinding Is Nothing) OrElse Not lifecycleBinding.IsReady) OrElse Not lifecycleBinding.RequiresComposedChildLifecycleProof) Then
                        Return False
                    End If
                Next
                Return True
            End Get
        End Property

        ''' <summary>
        ''' All three parts must hold. For example, Evaluate over a single active DRAVOLIOListBox
        ''' binding whose table entry is ready records no findings and may pass the active check.
        ''' AllComposedConsumersHaveChildLifecycleProof still finds no composed binding and returns
        ''' False, so that report is not ready. The Severity lambda needs no null guard because the
        ''' constructor already removed null findings.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return ((Not System.Linq.Enumerable.Any(Of DRAVOLIOVirtualizationReadinessFinding)(Me._findings, Function(finding) (finding.Severity = DRAVOLIOVirtualizationFindingSeverity.[Error]))) AndAlso Me.AllActiveConsumersHaveOfficialDispatcherLifecycle AndAlso Me.AllComposedConsumersHaveChildLifecycleProof)
            End Get
        End Property

        ''' <summary>
        ''' A null predicate yields 0 instead of throwing; otherwise this is a plain count over the
        ''' stored lifecycle entries.
        ''' </summary>
        Private Function CountLifecycleBindings(ByVal predicate As System.Func(Of DRAVOLIOVirtualizationConsumerLifecycleBinding, Boolean)) As Integer
            Dim num As Integer
            If (predicate Is Nothing) Then
                num = 0
            Else
                Dim lifecycleBinding As DRAVOLIOVirtualizationConsumerLifecycleBinding
                Dim num2 As Integer = 0
                For Each lifecycleBinding In Me._lifecycleBindings
                    If ((lifecycleBinding IsNot Nothing) AndAlso predicate(lifecycleBinding)) Then
                        num2 = (num2 + 1)
                    End If
                Next
                num = num2
            End If
            Return num
        End Function

        ''' <summary>
        ''' The requested id is trimmed, and a null or empty id returns Nothing without searching.
        ''' Matching is ordinal and case-sensitive against ConsumerId as stored, and when ids
        ''' repeat, the first entry in table order wins.
        ''' </summary>
        Friend Function FindLifecycleBinding(ByVal consumerId As String) As DRAVOLIOVirtualizationConsumerLifecycleBinding
            Dim targetId As String = (If(consumerId, String.Empty)).Trim()
            Return If((targetId.Length = 0), Nothing, System.Linq.Enumerable.FirstOrDefault(Of DRAVOLIOVirtualizationConsumerLifecycleBinding)(Me._lifecycleBindings, Function(binding) System.String.Equals(binding.ConsumerId, targetId, System.StringComparison.Ordinal)))
        End Function

    End Class

    ''' <summary>
    ''' Static-only gate, with a private constructor, that owns the fixed lifecycle table and the
    ''' finding codes it emits.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationConsumerLifecycleGate
        ''' <summary>
        ''' Evaluate writes these same codes as string literals, so renaming a constant changes
        ''' nothing Evaluate emits unless the literals are edited to match.
        ''' </summary>
        Friend Const MissingLifecycleProofCode As String = "DRAVOLIOVirtualizationConsumerLifecycle.MissingProof"
        Friend Const MissingOfficialDispatcherCode As String = "DRAVOLIOVirtualizationConsumerLifecycle.MissingOfficialDispatcher"
        Friend Const MissingDetachCancellationCode As String = "DRAVOLIOVirtualizationConsumerLifecycle.MissingDetachCancellation"
        ''' <summary>
        ''' These owner names equal the owner strings written literally in the table below.
        ''' </summary>
        Friend Const ControlRuntimeServicesDispatcherOwner As String = "DRAVOLIOControlRuntimeServices"
        Friend Const FloatSessionDispatcherOwner As String = "IMASFloatSession"
        Friend Const ComposedChildDispatcherOwner As String = "ComposedChildConsumers"
        ''' <summary>
        ''' The table below holds five entries owned by DRAVOLIOControlRuntimeServices, one owned by
        ''' IMASFloatSession and one owned by ComposedChildConsumers, seven in all, matching these
        ''' constants.
        ''' </summary>
        Friend Const RequiredActiveControlRuntimeDispatcherConsumers As Integer = 5
        Friend Const RequiredFloatSessionDispatcherConsumers As Integer = 1
        Friend Const RequiredComposedChildLifecycleConsumers As Integer = 1
        Friend Const RequiredGovernedConsumerCount As Integer = 7
        ''' <summary>
        ''' Fixed read-only table of seven lifecycle contracts, one per shared-controller consumer
        ''' id. Evaluate hands this whole table to every report, not only the entries that matched
        ''' the evaluated bindings.
        ''' </summary>
        Private Shared ReadOnly RequiredLifecycleBindings As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOVirtualizationConsumerLifecycleBinding) = New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIOVirtualizationConsumerLifecycleBinding)(New DRAVOLIOVirtualizationConsumerLifecycleBinding() {New DRAVOLIOVirtualizationConsumerLifecycleBinding("DRAVOLIOListBox", "DRAVOLIOControlRuntimeServices", True, True, True, True, False), New DRAVOLIOVirtualizationConsumerLifecycleBinding("DRAVOLIOListView", "DRAVOLIOControlRuntimeServices", True, True, True, True, False), New DRAVOLIOVirtualizationConsumerLifecycleBinding("DRAVOLIODataGrid", "DRAVOLIOControlRuntimeServices", True, True, True, True, False), New DRAVOLIOVirtualizationConsumerLifecycleBinding("DRAVOLIOTreeView", "DRAVOLIOControlRuntimeServices", True, True, True, True, False), New DRAVOLIOVirtualizationConsumerLifecycleBinding("DRAVOLIOTileBox", "DRAVOLIOControlRuntimeServices", True, True, True, True, False), New DRAVOLIOVirtualizationConsumerLifecycleBinding("DRAVOLIODropDownListFloatContent", "IMASFloatSession", True, False, True, True, False), New DRAVOLIOVirtualizationConsumerLifecycleBinding("DRAVOLIOFileExplorerView", "ComposedChildConsumers", False, False, False, False, True)})

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The result depends only on the consumer catalog's current bindings and this gate's
        ''' table.
        ''' </summary>
        Friend Shared Function EvaluateCurrentConsumers() As DRAVOLIOVirtualizationConsumerLifecycleReport
            Return DRAVOLIOVirtualizationConsumerLifecycleGate.Evaluate(DRAVOLIOVirtualizationConsumerCatalog.GetCurrentConsumers())
        End Function

        ''' <summary>
        ''' Null input becomes empty, and null bindings are dropped. Only bindings whose
        ''' IsActiveOrComposedSharedControllerConsumer is True are checked; the rest reach the
        ''' report without findings. A consumer with a contract can collect up to three findings:
        ''' missing proof when the contract is not ready, plus, for the active stage only, a missing
        ''' official dispatcher and missing detach cancellation.
        ''' </summary>
        Friend Shared Function Evaluate(ByVal bindings As System.Collections.Generic.IEnumerable(Of DRAVOLIOVirtualizationConsumerBinding)) As DRAVOLIOVirtualizationConsumerLifecycleReport
            Dim items As System.Collections.Generic.IEnumerable(Of DRAVOLIOVirtualizationConsumerBinding) = bindings
            If (bindings Is Nothing) Then
                items = System.Linq.Enumerable.Empty(Of DRAVOLIOVirtualizationConsumerBinding)()
            End If
            Dim bindingArray As DRAVOLIOVirtualizationConsumerBinding() = System.Linq.Enumerable.ToArray(Of DRAVOLIOVirtualizationConsumerBinding)(System.Linq.Enumerable.Where(Of DRAVOLIOVirtualizationConsumerBinding)(items, Function(binding) binding IsNot Nothing))
            Dim list As New System.Collections.Generic.List(Of DRAVOLIOVirtualizationReadinessFinding)()
            Dim consumerBinding As DRAVOLIOVirtualizationConsumerBinding
            For Each consumerBinding In bindingArray
                If (consumerBinding.IsActiveOrComposedSharedControllerConsumer) Then
                    Dim lifecycleBinding As DRAVOLIOVirtualizationConsumerLifecycleBinding = DRAVOLIOVirtualizationConsumerLifecycleGate.FindRequiredLifecycleBinding(consumerBinding.Id)
                    ' With no table entry for this id there is no contract to inspect, so one
                    ' error is recorded and the remaining checks are skipped.
                    If (lifecycleBinding Is Nothing) Then
                        list.Add(New DRAVOLIOVirtualizationReadinessFinding("DRAVOLIOVirtualizationConsumerLifecycle.MissingProof", consumerBinding.Id & " has no VIRT-02 dispatcher/lifecycle contract.", DRAVOLIOVirtualizationFindingSeverity.[Error]))
                    Else
                        If Not lifecycleBinding.IsReady Then
                            list.Add(New DRAVOLIOVirtualizationReadinessFinding("DRAVOLIOVirtualizationConsumerLifecycle.MissingProof", consumerBinding.Id & " has an incomplete VIRT-02 dispatcher/lifecycle contract.", DRAVOLIOVirtualizationFindingSeverity.[Error]))
                        End If
                        ' Composed-stage consumers skip this check and the next one, so their
                        ' contract is judged only through its IsReady.
                        If ((consumerBinding.Stage = DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer) AndAlso Not lifecycleBinding.RequiresOfficialDispatcher) Then
                            list.Add(New DRAVOLIOVirtualizationReadinessFinding("DRAVOLIOVirtualizationConsumerLifecycle.MissingOfficialDispatcher", consumerBinding.Id & " must use an official owner dispatcher for scroll repeat pulses.", DRAVOLIOVirtualizationFindingSeverity.[Error]))
                        End If
                        ' Either cancellation requirement satisfies this check, so a contract that
                        ' asks only for owner-detach cancellation passes just as one with
                        ' runtime-unbind cancellation does.
                        If (((consumerBinding.Stage = DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer) AndAlso Not lifecycleBinding.RequiresRuntimeUnbindCancellation) AndAlso Not lifecycleBinding.RequiresOwnerDetachCancellation) Then
                            list.Add(New DRAVOLIOVirtualizationReadinessFinding("DRAVOLIOVirtualizationConsumerLifecycle.MissingDetachCancellation", consumerBinding.Id & " must cancel scroll repeat lifecycle state when owner dispatcher/session is detached.", DRAVOLIOVirtualizationFindingSeverity.[Error]))
                        End If
                    End If
                End If
            Next
            ' The report receives the filtered input array, the full fixed table and the findings
            ' list, and it copies each of them.
            Return New DRAVOLIOVirtualizationConsumerLifecycleReport(bindingArray, DRAVOLIOVirtualizationConsumerLifecycleGate.RequiredLifecycleBindings, list)
        End Function

        ''' <summary>
        ''' Exposes the same shared read-only table rather than a copy.
        ''' </summary>
        Friend Shared Function GetRequiredLifecycleBindings() As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOVirtualizationConsumerLifecycleBinding)
            Return DRAVOLIOVirtualizationConsumerLifecycleGate.RequiredLifecycleBindings
        End Function

        ''' <summary>
        ''' Follows the same trimming, empty-id and ordinal first-match rules as the report's
        ''' FindLifecycleBinding, but searches only this gate's own table.
        ''' </summary>
        Private Shared Function FindRequiredLifecycleBinding(ByVal consumerId As String) As DRAVOLIOVirtualizationConsumerLifecycleBinding
            Dim targetId As String = (If(consumerId, String.Empty)).Trim()
            Return If((targetId.Length = 0), Nothing, System.Linq.Enumerable.FirstOrDefault(Of DRAVOLIOVirtualizationConsumerLifecycleBinding)(DRAVOLIOVirtualizationConsumerLifecycleGate.RequiredLifecycleBindings, Function(binding) System.String.Equals(binding.ConsumerId, targetId, System.StringComparison.Ordinal)))
        End Function

    End Class

End Namespace
