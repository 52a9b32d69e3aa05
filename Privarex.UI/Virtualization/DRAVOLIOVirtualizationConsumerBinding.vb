Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace Virtualization

    ''' <summary>
    ''' Catalog facts of one virtualization consumer: identity, kind and integration stage, the
    ''' axis and extent strategy it plans with, which ownership stays with the consumer, and, for
    ''' a composed consumer, the child consumers it consumes through.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationConsumerBinding

        Friend Sub New(id As String,
                       displayName As String,
                       consumerType As Type,
                       kind As DRAVOLIOVirtualizationConsumerKind,
                       stage As DRAVOLIOVirtualizationIntegrationStage,
                       recommendedAxis As DRAVOLIOVirtualizationAxis,
                       consumesSharedController As Boolean,
                       scrollRemainsConsumerOwned As Boolean,
                       layoutRemainsConsumerOwned As Boolean,
                       selectionRemainsConsumerOwned As Boolean,
                       extentStrategy As DRAVOLIOVirtualizationExtentStrategy,
                       requiresAutoInvalidationCoordinator As Boolean,
                       requiresConsumerBoundaryAudit As Boolean,
                       Optional composedThroughConsumerIds As IEnumerable(Of String) = Nothing)
            Me.Id = If(id, String.Empty).Trim()
            Me.DisplayName = If(displayName, String.Empty).Trim()
            Me.ConsumerType = consumerType
            Me.Kind = kind
            Me.Stage = stage
            Me.RecommendedAxis = recommendedAxis
            Me.ConsumesSharedController = consumesSharedController
            Me.ScrollRemainsConsumerOwned = scrollRemainsConsumerOwned
            Me.LayoutRemainsConsumerOwned = layoutRemainsConsumerOwned
            Me.SelectionRemainsConsumerOwned = selectionRemainsConsumerOwned
            Me.ExtentStrategy = extentStrategy
            Me.RequiresAutoInvalidationCoordinator = requiresAutoInvalidationCoordinator
            Me.RequiresConsumerBoundaryAudit = requiresConsumerBoundaryAudit
            Me.ComposedThroughConsumerIds = New ReadOnlyCollection(Of String)(
                If(composedThroughConsumerIds, Array.Empty(Of String)()).
                    Where(Function(childId) Not String.IsNullOrWhiteSpace(childId)).
                    Select(Function(childId) childId.Trim()).
                    Distinct(StringComparer.Ordinal).
                    ToList())
        End Sub

        Friend ReadOnly Property Id As String
        Friend ReadOnly Property DisplayName As String
        Friend ReadOnly Property ConsumerType As Type
        Friend ReadOnly Property Kind As DRAVOLIOVirtualizationConsumerKind
        Friend ReadOnly Property Stage As DRAVOLIOVirtualizationIntegrationStage
        Friend ReadOnly Property RecommendedAxis As DRAVOLIOVirtualizationAxis
        Friend ReadOnly Property ConsumesSharedController As Boolean
        Friend ReadOnly Property ScrollRemainsConsumerOwned As Boolean
        Friend ReadOnly Property LayoutRemainsConsumerOwned As Boolean
        Friend ReadOnly Property SelectionRemainsConsumerOwned As Boolean
        Friend ReadOnly Property ExtentStrategy As DRAVOLIOVirtualizationExtentStrategy
        Friend ReadOnly Property RequiresAutoInvalidationCoordinator As Boolean
        Friend ReadOnly Property RequiresConsumerBoundaryAudit As Boolean
        Friend ReadOnly Property ComposedThroughConsumerIds As IReadOnlyList(Of String)

        ''' <summary>An id, a display name and a consumer type.</summary>
        Friend ReadOnly Property IsStructurallyValid As Boolean
            Get
                Return Id.Length > 0 AndAlso DisplayName.Length > 0 AndAlso ConsumerType IsNot Nothing
            End Get
        End Property

        ''' <summary>Composed stage, consuming the shared controller through at least one child consumer.</summary>
        Friend ReadOnly Property IsComposedSharedControllerConsumer As Boolean
            Get
                Return Stage = DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer AndAlso
                    ConsumesSharedController AndAlso
                    ComposedThroughConsumerIds.Count > 0
            End Get
        End Property

        Friend ReadOnly Property IsActiveOrComposedSharedControllerConsumer As Boolean
            Get
                Return (Stage = DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer AndAlso ConsumesSharedController) OrElse
                    IsComposedSharedControllerConsumer
            End Get
        End Property

    End Class

End Namespace
