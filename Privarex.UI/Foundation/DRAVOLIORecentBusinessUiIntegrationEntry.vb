Option Strict On
Option Explicit On

Namespace Foundation

    ''' <summary>
    ''' One recent business/UI system in the integration closure: its owner, component, gate and
    ''' evidence pointers, its status and the facts behind it. Text is stored trimmed.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORecentBusinessUiIntegrationEntry

        ''' <summary>
        ''' The constructor validates nothing. Blank names, a Closed status or False facts are
        ''' stored as given, and only IsClosed judges whether they add up.
        ''' </summary>
        Friend Sub New(systemName As String,
                       ownerSystem As String,
                       componentName As String,
                       requiredGateName As String,
                       evidenceReportName As String,
                       status As DRAVOLIORecentBusinessUiIntegrationStatus,
                       ownerReady As Boolean,
                       descriptorFound As Boolean,
                       surfaceReady As Boolean,
                       radiusReady As Boolean,
                       shadowReady As Boolean,
                       interactionReady As Boolean,
                       contractReady As Boolean,
                       hasNoPublicApiExpansion As Boolean,
                       hasNoRuntimeBehaviorChange As Boolean,
                       hasNoVisualBehaviorChange As Boolean,
                       hasNoWrapperAdapterBridgePath As Boolean,
                       hasNoParallelPath As Boolean,
                       summary As String)
            ' Every stored name goes through Normalize, so each string property is non-null and
            ' trimmed. IsClosed relies on this when it tests Length.
            Me.SystemName = Normalize(systemName)
            Me.OwnerSystem = Normalize(ownerSystem)
            Me.RequiredGateName = Normalize(requiredGateName)
            Me.EvidenceReportName = Normalize(evidenceReportName)
            ' Status is stored as given and is not derived from the facts below. A Closed status
            ' can sit beside a False fact, and IsClosed then returns False.
            Me.Status = status
            ' The readiness and no-change facts are stored unchanged, and each one must be True
            ' for IsClosed.
            Me.OwnerReady = ownerReady
            Me.DescriptorFound = descriptorFound
            Me.SurfaceReady = surfaceReady
            Me.RadiusReady = radiusReady
            Me.ShadowReady = shadowReady
            Me.InteractionReady = interactionReady
            Me.ContractReady = contractReady
            Me.HasNoPublicApiExpansion = hasNoPublicApiExpansion
            Me.HasNoRuntimeBehaviorChange = hasNoRuntimeBehaviorChange
            Me.HasNoVisualBehaviorChange = hasNoVisualBehaviorChange
            Me.HasNoWrapperAdapterBridgePath = hasNoWrapperAdapterBridgePath
            Me.HasNoParallelPath = hasNoParallelPath
            ' Summary is normalized like the names but plays no part in IsClosed.
            Me.Summary = Normalize(summary)
        End Sub

        Friend ReadOnly Property SystemName As String
        Friend ReadOnly Property OwnerSystem As String
        Friend ReadOnly Property RequiredGateName As String
        Friend ReadOnly Property EvidenceReportName As String
        Friend ReadOnly Property Status As DRAVOLIORecentBusinessUiIntegrationStatus
        Friend ReadOnly Property OwnerReady As Boolean
        Friend ReadOnly Property DescriptorFound As Boolean
        Friend ReadOnly Property SurfaceReady As Boolean
        Friend ReadOnly Property RadiusReady As Boolean
        Friend ReadOnly Property ShadowReady As Boolean
        Friend ReadOnly Property InteractionReady As Boolean
        Friend ReadOnly Property ContractReady As Boolean
        Friend ReadOnly Property HasNoPublicApiExpansion As Boolean
        Friend ReadOnly Property HasNoRuntimeBehaviorChange As Boolean
        Friend ReadOnly Property HasNoVisualBehaviorChange As Boolean
        Friend ReadOnly Property HasNoWrapperAdapterBridgePath As Boolean
        Friend ReadOnly Property HasNoParallelPath As Boolean
        Friend ReadOnly Property Summary As String

        ''' <summary>Closed status, complete pointers and every fact True.</summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                ' The chain stops at the first failing term, starting with Status. Example: a
                ' Closed status with every fact True but a whitespace-only evidence name gives
                ' False, because trimming left that name with length zero.
                Return Status = DRAVOLIORecentBusinessUiIntegrationStatus.Closed _
                   AndAlso SystemName.Length > 0 AndAlso OwnerSystem.Length > 0 _
                   AndAlso RequiredGateName.Length > 0 AndAlso EvidenceReportName.Length > 0 _
                   AndAlso OwnerReady AndAlso DescriptorFound AndAlso SurfaceReady AndAlso RadiusReady _
                   AndAlso ShadowReady AndAlso InteractionReady AndAlso ContractReady _
                   AndAlso HasNoPublicApiExpansion AndAlso HasNoRuntimeBehaviorChange AndAlso HasNoVisualBehaviorChange _
                   AndAlso HasNoWrapperAdapterBridgePath AndAlso HasNoParallelPath
            End Get
        End Property

        ''' <summary>
        ''' Null becomes empty and surrounding whitespace is removed; for example, "  Orders " gives
        ''' "Orders".
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
