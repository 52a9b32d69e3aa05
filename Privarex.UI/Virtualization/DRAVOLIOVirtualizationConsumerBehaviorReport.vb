' Snapshots virtualization consumer bindings, readiness findings and two lists of proof strings as
' read-only lists, then derives counts and readiness flags from them each time a property is read.
' Behavior proofs are matched as strings built by CreateBehaviorKey from a binding id and a
' dimension id. A consumer counts as proved for a dimension only when that exact "id:dimension"
' key was supplied. Active shared-controller consumers must carry a key for each of the ten
' required dimensions, while composed consumers need only the ComposedThroughChildren key. IsReady
' combines both checks with the absence of any Error-severity finding.
Imports System.Collections.ObjectModel

Namespace Virtualization

    ''' <summary>
    ''' Summarizes behavior proof coverage for virtualization consumers without exposing live containers.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationConsumerBehaviorReport

        ''' <summary>
        ''' Each dimension id is joined with a consumer id by CreateBehaviorKey, for example
        ''' "DRAVOLIOListBox:HitTest".
        ''' </summary>
        Friend Const LogicalItemPressureDimension As String = "100kLogicalItemPressure"
        Friend Const RenderPlanDimension As String = "RenderPlan"
        Friend Const SparseMeasurementDimension As String = "SparseMeasurement"
        Friend Const ScrollToIndexDimension As String = "ScrollToIndex"
        Friend Const HitTestDimension As String = "HitTest"
        Friend Const DetachReleaseDimension As String = "DetachRelease"
        Friend Const ThemeInvalidationDimension As String = "ThemeInvalidation"
        Friend Const DpiInvalidationDimension As String = "DpiInvalidation"
        Friend Const RtlInvalidationDimension As String = "RtlInvalidation"
        Friend Const ResizeInvalidationDimension As String = "ResizeInvalidation"
        Friend Const ComposedThroughChildrenDimension As String = "ComposedThroughChildren"

        ''' <summary>
        ''' The ten dimensions that each active consumer must prove. ComposedThroughChildren is left
        ''' out because composed consumers are checked for it separately. The array is wrapped in a
        ''' ReadOnlyCollection so the shared list cannot be changed through the properties that hand
        ''' it out.
        ''' </summary>
        Private Shared ReadOnly RequiredActiveDimensions As IReadOnlyList(Of String) = New ReadOnlyCollection(Of String)(New String() {
            LogicalItemPressureDimension,
            RenderPlanDimension,
            SparseMeasurementDimension,
            ScrollToIndexDimension,
            HitTestDimension,
            DetachReleaseDimension,
            ThemeInvalidationDimension,
            DpiInvalidationDimension,
            RtlInvalidationDimension,
            ResizeInvalidationDimension
        })

        Private ReadOnly _bindings As IReadOnlyList(Of DRAVOLIOVirtualizationConsumerBinding)
        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)
        Private ReadOnly _provedConsumerIds As IReadOnlyList(Of String)
        Private ReadOnly _provedConsumerBehaviorKeys As IReadOnlyList(Of String)

        ''' <summary>
        ''' Null sequences become empty and null elements are dropped, so the properties below never
        ''' see a null list or item. Leaving the optional behavior keys as Nothing gives an empty
        ''' key list, which makes both All...Proved flags False.
        ''' </summary>
        Friend Sub New(bindings As IEnumerable(Of DRAVOLIOVirtualizationConsumerBinding),
                       findings As IEnumerable(Of DRAVOLIOVirtualizationReadinessFinding),
                       provedConsumerIds As IEnumerable(Of String),
                       Optional provedConsumerBehaviorKeys As IEnumerable(Of String) = Nothing)
            _bindings = New ReadOnlyCollection(Of DRAVOLIOVirtualizationConsumerBinding)(
                If(bindings, Enumerable.Empty(Of DRAVOLIOVirtualizationConsumerBinding)()).
                    Where(Function(binding) binding IsNot Nothing).
                    ToArray())
            _findings = New ReadOnlyCollection(Of DRAVOLIOVirtualizationReadinessFinding)(
                If(findings, Enumerable.Empty(Of DRAVOLIOVirtualizationReadinessFinding)()).
                    Where(Function(finding) finding IsNot Nothing).
                    ToArray())
            ' Ids and keys are stored trimmed, without empties and without repeats, so the
            ' Contains calls below act as exact ordinal lookups.
            _provedConsumerIds = New ReadOnlyCollection(Of String)(NormalizeIds(provedConsumerIds))
            _provedConsumerBehaviorKeys = New ReadOnlyCollection(Of String)(NormalizeIds(provedConsumerBehaviorKeys))
        End Sub

        Friend ReadOnly Property Bindings As IReadOnlyList(Of DRAVOLIOVirtualizationConsumerBinding)
            Get
                Return _bindings
            End Get
        End Property

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property ProvedConsumerIds As IReadOnlyList(Of String)
            Get
                Return _provedConsumerIds
            End Get
        End Property

        Friend ReadOnly Property ProvedConsumerBehaviorKeys As IReadOnlyList(Of String)
            Get
                Return _provedConsumerBehaviorKeys
            End Get
        End Property

        ''' <summary>
        ''' The shared and instance properties return the same ten-item list, and
        ''' RequiredActiveBehaviorDimensionCount reports its length, 10.
        ''' </summary>
        Friend Shared ReadOnly Property RequiredActiveBehaviorDimensionIds As IReadOnlyList(Of String)
            Get
                Return RequiredActiveDimensions
            End Get
        End Property

        Friend ReadOnly Property RequiredActiveBehaviorDimensions As IReadOnlyList(Of String)
            Get
                Return RequiredActiveDimensions
            End Get
        End Property

        Friend ReadOnly Property RequiredActiveBehaviorDimensionCount As Integer
            Get
                Return RequiredActiveDimensions.Count
            End Get
        End Property

        Friend ReadOnly Property ProvedConsumerCount As Integer
            Get
                Return _provedConsumerIds.Count
            End Get
        End Property

        ''' <summary>
        ''' Counts active-stage bindings whose Id appears among the proved consumer ids. Bindings
        ''' are not deduplicated, so an id listed twice in the bindings is counted twice.
        ''' </summary>
        Friend ReadOnly Property ActiveSharedControllerProofCount As Integer
            Get
                Return Enumerable.Count(_bindings, Function(binding)
                                                       Return binding IsNot Nothing AndAlso
                                                              binding.Stage = DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer AndAlso
                                                              _provedConsumerIds.Contains(binding.Id)
                                                   End Function)
            End Get
        End Property

        ''' <summary>
        ''' Same count as the previous property, but for composed-stage bindings.
        ''' </summary>
        Friend ReadOnly Property ComposedSharedControllerProofCount As Integer
            Get
                Return Enumerable.Count(_bindings, Function(binding)
                                                       Return binding IsNot Nothing AndAlso
                                                              binding.Stage = DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer AndAlso
                                                              _provedConsumerIds.Contains(binding.Id)
                                                   End Function)
            End Get
        End Property

        ''' <summary>
        ''' Counts each proved key whose text does not end with ":ComposedThroughChildren",
        ''' whichever consumer it names. For example, {"A:HitTest", "A:RenderPlan",
        ''' "B:ComposedThroughChildren"} gives 2.
        ''' </summary>
        Friend ReadOnly Property ActiveConsumerBehaviorKeyCount As Integer
            Get
                Return Enumerable.Count(_provedConsumerBehaviorKeys, Function(key) Not IsComposedBehaviorKey(key))
            End Get
        End Property

        Friend ReadOnly Property AllActiveConsumersProvedRequiredBehaviorDimensions As Boolean
            Get
                If _bindings Is Nothing Then
                    Return False
                End If

                ' Only ActiveSharedControllerConsumer bindings are checked here, and composed ones
                ' are handled by AllComposedConsumersProvedThroughChildren.
                Dim activeConsumers As DRAVOLIOVirtualizationConsumerBinding() = _bindings.
                    Where(Function(binding) binding IsNot Nothing AndAlso binding.Stage = DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer).
                    ToArray()
                ' With no active consumer the flag is False rather than vacuously True, so IsReady
                ' needs at least one active consumer.
                If activeConsumers.Length = 0 Then
                    Return False
                End If

                ' Each active binding needs all ten keys, and the loop stops at the first missing
                ' one. With two active consumers, ten keys for the first and nine for the second,
                ' the result is False.
                For Each binding As DRAVOLIOVirtualizationConsumerBinding In activeConsumers
                    For Each dimension As String In RequiredActiveDimensions
                        If Not _provedConsumerBehaviorKeys.Contains(CreateBehaviorKey(binding.Id, dimension)) Then
                            Return False
                        End If
                    Next
                Next

                Return True
            End Get
        End Property

        Friend ReadOnly Property AllComposedConsumersProvedThroughChildren As Boolean
            Get
                Dim composedConsumers As DRAVOLIOVirtualizationConsumerBinding() = _bindings.
                    Where(Function(binding) binding IsNot Nothing AndAlso binding.Stage = DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer).
                    ToArray()
                ' As with active consumers, an empty set gives False, so readiness also requires
                ' at least one composed consumer.
                If composedConsumers.Length = 0 Then
                    Return False
                End If

                ' Only the single ComposedThroughChildren key is required per composed binding.
                ' The ten active dimensions are not asked of it.
                Return composedConsumers.All(Function(binding)
                                                 Return _provedConsumerBehaviorKeys.Contains(CreateBehaviorKey(binding.Id, ComposedThroughChildrenDimension))
                                             End Function)
            End Get
        End Property

        Friend ReadOnly Property IsReady As Boolean
            Get
                ' A single Error finding blocks readiness, while findings of other severities do
                ' not. All three conditions must hold.
                Return Not _findings.Any(Function(finding) finding.Severity = DRAVOLIOVirtualizationFindingSeverity.Error) AndAlso
                       AllActiveConsumersProvedRequiredBehaviorDimensions AndAlso
                       AllComposedConsumersProvedThroughChildren
            End Get
        End Property

        ''' <summary>
        ''' Both parts are trimmed and a null becomes empty. For example, (" DRAVOLIOTreeView ",
        ''' "HitTest") gives "DRAVOLIOTreeView:HitTest", and (Nothing, "HitTest") gives ":HitTest".
        ''' </summary>
        Friend Shared Function CreateBehaviorKey(consumerId As String, dimensionId As String) As String
            Return If(consumerId, String.Empty).Trim() & ":" & If(dimensionId, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Keeps first-seen order. For example, {" A", "A", "", Nothing, "B "} becomes {"A", "B"},
        ''' and a null sequence becomes an empty array.
        ''' </summary>
        Private Shared Function NormalizeIds(ids As IEnumerable(Of String)) As String()
            Dim result As New List(Of String)()
            If ids Is Nothing Then
                Return result.ToArray()
            End If

            For Each id As String In ids
                Dim normalized As String = If(id, String.Empty).Trim()
                ' The duplicate check is ordinal and case-sensitive against ids already kept, so
                ' "A" and "a" both survive.
                If normalized.Length = 0 OrElse result.Contains(normalized) Then
                    Continue For
                End If

                result.Add(normalized)
            Next

            Return result.ToArray()
        End Function

        Private Shared Function IsComposedBehaviorKey(key As String) As Boolean
            ' Matches the suffix of the whole key by ordinal comparison, so
            ' "X:ComposedThroughChildren" matches but a lowercase dimension does not. A null key
            ' is treated as empty and never matches.
            Return If(key, String.Empty).EndsWith(":" & ComposedThroughChildrenDimension, StringComparison.Ordinal)
        End Function

    End Class

End Namespace
