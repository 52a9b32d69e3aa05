' Collects accessibility bindings for virtualized surfaces and rolls them into a single readiness
' verdict. Each binding normalizes its constructor inputs once, so later checks read trimmed
' strings and non-negative counts. IsStructurallyValid judges a binding on its own. The report
' takes three inputs: bindings, readiness findings, and the consumer ids that passed proof. It
' drops null entries and blank or repeated ids, then derives counts and all-bindings flags from
' those lists. IsReady combines them: proved ids must pair with bindings, every binding must carry
' all three capabilities, and no Error finding may remain.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace Virtualization
    ''' <summary>
    ''' Immutable description of one virtualized surface; the constructor fixes every value and
    ''' nothing changes it afterwards.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationAccessibleRangeBinding
        Private ReadOnly _composedThroughConsumerIds As IReadOnlyList(Of String)

        Friend Sub New(
                consumerId As String,
                displayName As String,
                logicalItemCount As Integer,
                offscreenTargetIndex As Integer,
                viewportExtentPx As Single,
                maxRealizedRequestCount As Integer,
                usesScrollToIndexBridge As Boolean,
                exposesLogicalPositionMetadata As Boolean,
                keepsSnapshotBoundedToRealizedRange As Boolean,
                Optional isTileGrid As Boolean = False,
                Optional columnCount As Integer = 1,
                Optional isComposed As Boolean = False,
                Optional composedThroughConsumerIds As IEnumerable(Of String) = Nothing)
            ' Null names become empty strings and surrounding spaces are cut, so a blank id fails
            ' IsStructurallyValid instead of throwing.
            Me.ConsumerId = If(consumerId, String.Empty).Trim()
            Me.DisplayName = If(displayName, String.Empty).Trim()
            ' Negative counts and indexes are clamped to zero rather than rejected; a zero item
            ' count then fails the validity check.
            Me.LogicalItemCount = System.Math.Max(0, logicalItemCount)
            Me.OffscreenTargetIndex = System.Math.Max(0, offscreenTargetIndex)
            ' The extent passes through the shared numeric guard and is then floored at zero, so a
            ' width below zero ends up as zero.
            Me.ViewportExtentPx = System.Math.Max(0F, DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(viewportExtentPx))
            Me.MaxRealizedRequestCount = System.Math.Max(0, maxRealizedRequestCount)
            Me.UsesScrollToIndexBridge = usesScrollToIndexBridge
            Me.ExposesLogicalPositionMetadata = exposesLogicalPositionMetadata
            Me.KeepsSnapshotBoundedToRealizedRange = keepsSnapshotBoundedToRealizedRange
            Me.IsTileGrid = isTileGrid
            ' At least one column, so 0 or a negative value becomes 1; neither IsTileGrid nor
            ' ColumnCount takes part in IsStructurallyValid.
            Me.ColumnCount = System.Math.Max(1, columnCount)
            Me.IsComposed = isComposed
            ' Composed ids are trimmed, blanks dropped and repeats removed, keeping first-seen
            ' order; a null sequence yields an empty list, never Nothing.
            _composedThroughConsumerIds = NormalizeComposedThroughConsumerIds(composedThroughConsumerIds)
        End Sub

        Friend ReadOnly Property ConsumerId As String
        Friend ReadOnly Property DisplayName As String
        Friend ReadOnly Property LogicalItemCount As Integer
        Friend ReadOnly Property OffscreenTargetIndex As Integer
        Friend ReadOnly Property ViewportExtentPx As Single
        Friend ReadOnly Property MaxRealizedRequestCount As Integer
        Friend ReadOnly Property UsesScrollToIndexBridge As Boolean
        Friend ReadOnly Property ExposesLogicalPositionMetadata As Boolean
        Friend ReadOnly Property KeepsSnapshotBoundedToRealizedRange As Boolean
        Friend ReadOnly Property IsTileGrid As Boolean
        Friend ReadOnly Property ColumnCount As Integer
        Friend ReadOnly Property IsComposed As Boolean

        Friend ReadOnly Property ComposedThroughConsumerIds As IReadOnlyList(Of String)
            Get
                Return _composedThroughConsumerIds
            End Get
        End Property

        ''' <summary>
        ''' True only when the binding has both names, at least one item, a target index inside
        ''' 0..LogicalItemCount-1, a positive viewport and realized budget, and all three capability
        ''' flags; a composed binding also needs at least one composing id. Example:
        ''' LogicalItemCount 50 with OffscreenTargetIndex 50 fails, because the target must be below
        ''' 50.
        ''' </summary>
        Friend ReadOnly Property IsStructurallyValid As Boolean
            Get
                Return ConsumerId.Length > 0 AndAlso
                    DisplayName.Length > 0 AndAlso
                    LogicalItemCount > 0 AndAlso
                    OffscreenTargetIndex >= 0 AndAlso
                    OffscreenTargetIndex < LogicalItemCount AndAlso
                    ViewportExtentPx > 0.0F AndAlso
                    MaxRealizedRequestCount > 0 AndAlso
                    UsesScrollToIndexBridge AndAlso
                    ExposesLogicalPositionMetadata AndAlso
                    KeepsSnapshotBoundedToRealizedRange AndAlso
                    (Not IsComposed OrElse _composedThroughConsumerIds.Count > 0)
            End Get
        End Property

        ''' <summary>
        ''' Comparison uses the list's default string equality, so ids differing only in letter case
        ''' both stay. Example: {" a ", "a", "", Nothing, "A"} becomes {"a", "A"}.
        ''' </summary>
        Private Shared Function NormalizeComposedThroughConsumerIds(ids As IEnumerable(Of String)) As IReadOnlyList(Of String)
            Dim normalized As New List(Of String)()
            If ids IsNot Nothing Then
                For Each value As String In ids
                    Dim id As String = If(value, String.Empty).Trim()
                    If id.Length = 0 OrElse normalized.Contains(id) Then
                        Continue For
                    End If

                    normalized.Add(id)
                Next
            End If

            Return New ReadOnlyCollection(Of String)(normalized.ToArray())
        End Function
    End Class

    ''' <summary>
    ''' Read-only snapshot of an accessible-range proof run; it never consults IsStructurallyValid,
    ''' only capability flags and id matches.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationAccessibleRangeReport
        Private ReadOnly _bindings As IReadOnlyList(Of DRAVOLIOVirtualizationAccessibleRangeBinding)
        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)
        Private ReadOnly _provedConsumerIds As IReadOnlyList(Of String)

        Friend Sub New(
                bindings As IEnumerable(Of DRAVOLIOVirtualizationAccessibleRangeBinding),
                findings As IEnumerable(Of DRAVOLIOVirtualizationReadinessFinding),
                provedConsumerIds As IEnumerable(Of String))
            ' Null sequences become empty and null elements are filtered out, so later Where and
            ' All calls can read bindings and findings without guards.
            Dim safeBindings As IEnumerable(Of DRAVOLIOVirtualizationAccessibleRangeBinding) =
                If(bindings, Enumerable.Empty(Of DRAVOLIOVirtualizationAccessibleRangeBinding)())
            _bindings = New ReadOnlyCollection(Of DRAVOLIOVirtualizationAccessibleRangeBinding)(
                safeBindings.Where(Function(binding) binding IsNot Nothing).ToArray())

            Dim safeFindings As IEnumerable(Of DRAVOLIOVirtualizationReadinessFinding) =
                If(findings, Enumerable.Empty(Of DRAVOLIOVirtualizationReadinessFinding)())
            _findings = New ReadOnlyCollection(Of DRAVOLIOVirtualizationReadinessFinding)(
                safeFindings.Where(Function(finding) finding IsNot Nothing).ToArray())
            ' Proved ids get the same trim, drop-blank and de-duplicate pass as composed ids.
            _provedConsumerIds = New ReadOnlyCollection(Of String)(NormalizeIds(provedConsumerIds))
        End Sub

        Friend ReadOnly Property Bindings As IReadOnlyList(Of DRAVOLIOVirtualizationAccessibleRangeBinding)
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

        Friend ReadOnly Property AccessibleRangeSurfaceCount As Integer
            Get
                Return _bindings.Count
            End Get
        End Property

        ''' <summary>
        ''' Counts distinct proved ids, which may include ids that match no binding.
        ''' </summary>
        Friend ReadOnly Property ProvedAccessibleRangeSurfaceCount As Integer
            Get
                Return _provedConsumerIds.Count
            End Get
        End Property

        ''' <summary>
        ''' Counts non-composed bindings whose ConsumerId is among the proved ids; two bindings
        ''' sharing one id are each counted. ComposedAccessibleRangeProofCount is the composed half
        ''' of the same split, so together they count every binding with a proved id.
        ''' </summary>
        Friend ReadOnly Property ActiveAccessibleRangeProofCount As Integer
            Get
                Return _bindings.Where(Function(binding) binding IsNot Nothing AndAlso
                    Not binding.IsComposed AndAlso
                    _provedConsumerIds.Contains(binding.ConsumerId)).Count()
            End Get
        End Property

        Friend ReadOnly Property ComposedAccessibleRangeProofCount As Integer
            Get
                Return _bindings.Where(Function(binding) binding IsNot Nothing AndAlso
                    binding.IsComposed AndAlso
                    _provedConsumerIds.Contains(binding.ConsumerId)).Count()
            End Get
        End Property

        ''' <summary>
        ''' False on an empty binding list, since All alone returns True for no elements; the two
        ''' flags below follow the same rule.
        ''' </summary>
        Friend ReadOnly Property AllBindingsExposeLogicalPositionMetadata As Boolean
            Get
                Return _bindings.Count > 0 AndAlso _bindings.All(Function(binding) binding.ExposesLogicalPositionMetadata)
            End Get
        End Property

        Friend ReadOnly Property AllBindingsUseScrollToIndexBridge As Boolean
            Get
                Return _bindings.Count > 0 AndAlso _bindings.All(Function(binding) binding.UsesScrollToIndexBridge)
            End Get
        End Property

        Friend ReadOnly Property AllSnapshotsBoundedToRealizedRange As Boolean
            Get
                Return _bindings.Count > 0 AndAlso _bindings.All(Function(binding) binding.KeepsSnapshotBoundedToRealizedRange)
            End Get
        End Property

        ''' <summary>
        ''' Needs at least one binding, as many distinct proved ids as bindings, a proved id
        ''' matching every binding, all three capabilities on every binding, and no Error-severity
        ''' finding. Findings of other severities do not block readiness.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                ' The two count tests catch different mistakes. Example: bindings A and B with
                ' proved ids {A, C} pass the equal-count test (2 = 2), but only A matches, so the
                ' proof sum is 1 and the report is not ready. With proved ids {A, B, C}, the sum
                ' is 2, but the count test rejects the extra id.
                Return _bindings.Count > 0 AndAlso
                    _provedConsumerIds.Count = _bindings.Count AndAlso
                    ActiveAccessibleRangeProofCount + ComposedAccessibleRangeProofCount = _bindings.Count AndAlso
                    AllBindingsExposeLogicalPositionMetadata AndAlso
                    AllBindingsUseScrollToIndexBridge AndAlso
                    AllSnapshotsBoundedToRealizedRange AndAlso
                    Not _findings.Any(Function(finding) finding.Severity = DRAVOLIOVirtualizationFindingSeverity.Error)
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty array for Nothing. Otherwise it trims each id, skips blank and
        ''' already-seen ids with case-sensitive comparison, and keeps first-seen order.
        ''' </summary>
        Private Shared Function NormalizeIds(ids As IEnumerable(Of String)) As String()
            Dim result As New List(Of String)()
            If ids Is Nothing Then
                Return result.ToArray()
            End If

            For Each value As String In ids
                Dim id As String = If(value, String.Empty).Trim()
                If id.Length = 0 OrElse result.Contains(id) Then
                    Continue For
                End If

                result.Add(id)
            Next

            Return result.ToArray()
        End Function
    End Class
End Namespace
