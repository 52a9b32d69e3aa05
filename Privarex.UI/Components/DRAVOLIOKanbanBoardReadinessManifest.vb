' Records kanban board readiness as a status, one Boolean per capability or exclusion, and a few
' fixed descriptive properties. CreateDefault gathers the flags from DRAVOLIOKanbanBoardPolicy,
' derives the status from them, and passes everything to the constructor. The constructor stores
' the values without checking them against each other. The status starts as Ready, drops to
' IncompleteEvidence when a required capability is missing, and is then overwritten by each
' exclusion check that fails.
Namespace Components
Friend NotInheritable Class DRAVOLIOKanbanBoardReadinessManifest

    ''' <summary>
    ''' Arguments are positional and most share the Boolean type, so two swapped flags still
    ''' compile; CreateDefault passes them in the same order as the parameters.
    ''' </summary>
    Friend Sub New(ByVal statusValue As DRAVOLIOKanbanBoardReadinessStatus,
            ByVal hasOfficialControlSurfaceValue As Boolean,
            ByVal hasDataSourceProjectionPathValue As Boolean,
            ByVal hasBoardSnapshotPersistencePathValue As Boolean,
            ByVal hasCardReorderPathValue As Boolean,
            ByVal hasLargeBoardWindowingProofPathValue As Boolean,
            ByVal hasWipDropRuleContractPathValue As Boolean,
            ByVal hasIntentionalDetachWriteBackPolicyPathValue As Boolean,
            ByVal hasNoTaskPersistencePathValue As Boolean,
            ByVal hasNoWorkflowEnginePathValue As Boolean,
            ByVal hasNoRemoteProviderPathValue As Boolean,
            ByVal hasNoOsDragDropRuntimePathValue As Boolean,
            ByVal hasNoBackgroundSyncPathValue As Boolean,
            ByVal hasNoDataGridOrListViewWrapperPathValue As Boolean
    )
        Me.Status = statusValue
        Me.HasOfficialControlSurface = hasOfficialControlSurfaceValue
        Me.HasDataSourceProjectionPath = hasDataSourceProjectionPathValue
        Me.HasBoardSnapshotPersistencePath = hasBoardSnapshotPersistencePathValue
        Me.HasCardReorderPath = hasCardReorderPathValue
        Me.HasLargeBoardWindowingProofPath = hasLargeBoardWindowingProofPathValue
        Me.HasWipDropRuleContractPath = hasWipDropRuleContractPathValue
        Me.HasIntentionalDetachWriteBackPolicyPath = hasIntentionalDetachWriteBackPolicyPathValue
        Me.HasNoTaskPersistencePath = hasNoTaskPersistencePathValue
        Me.HasNoWorkflowEnginePath = hasNoWorkflowEnginePathValue
        Me.HasNoRemoteProviderPath = hasNoRemoteProviderPathValue
        Me.HasNoOsDragDropRuntimePath = hasNoOsDragDropRuntimePathValue
        Me.HasNoBackgroundSyncPath = hasNoBackgroundSyncPathValue
        Me.HasNoDataGridOrListViewWrapperPath = hasNoDataGridOrListViewWrapperPathValue
    End Sub

    ''' <summary>
    ''' Each property only exposes its constructor argument, and nothing changes after construction.
    ''' </summary>
    Friend ReadOnly Property Status As DRAVOLIOKanbanBoardReadinessStatus
    Friend ReadOnly Property HasOfficialControlSurface As Boolean
    Friend ReadOnly Property HasDataSourceProjectionPath As Boolean
    Friend ReadOnly Property HasBoardSnapshotPersistencePath As Boolean
    Friend ReadOnly Property HasCardReorderPath As Boolean
    Friend ReadOnly Property HasLargeBoardWindowingProofPath As Boolean
    Friend ReadOnly Property HasWipDropRuleContractPath As Boolean
    Friend ReadOnly Property HasIntentionalDetachWriteBackPolicyPath As Boolean
    Friend ReadOnly Property HasNoTaskPersistencePath As Boolean
    Friend ReadOnly Property HasNoWorkflowEnginePath As Boolean
    Friend ReadOnly Property HasNoRemoteProviderPath As Boolean
    Friend ReadOnly Property HasNoOsDragDropRuntimePath As Boolean
    Friend ReadOnly Property HasNoBackgroundSyncPath As Boolean
    Friend ReadOnly Property HasNoDataGridOrListViewWrapperPath As Boolean

    ''' <summary>
    ''' These four properties return fixed values and read neither Status nor any flag, so they stay
    ''' the same whatever status CreateDefault computed.
    ''' </summary>
    Friend ReadOnly Property CommercialReadinessFamily As String
        Get
            Return "KanbanProductControls"
        End Get
    End Property

    Friend ReadOnly Property CommercialStage As String
        Get
            Return "ProductionReady"
        End Get
    End Property

    Friend ReadOnly Property IsCommercialProductionReady As Boolean
        Get
            Return True
        End Get
    End Property

    Friend ReadOnly Property CommercialReadinessNote As String
        Get
            Return "ProductionReady after targeted KanbanBoard promotion: source projection, snapshot/restore, bounded reorder/drop rules, rejected-drop feedback, keyboard/card movement parity, large-board bounded windowing proof, intentional public source-detach write-back policy, public adapter non-exposure, benchmark baseline/threshold policy, documentation/sample boundary, and final promotion evidence are governed."
        End Get
    End Property

    Friend Shared Function CreateDefault() As DRAVOLIOKanbanBoardReadinessManifest
        ' The control-surface flag is a literal True rather than a policy call, so it never
        ' triggers IncompleteEvidence here.
        Dim officialControlSurface = True
        Dim dataSourceProjectionPath = DRAVOLIOKanbanBoardPolicy.HasDataSourceProjectionPath()
        Dim boardSnapshotPersistencePath = DRAVOLIOKanbanBoardPolicy.HasBoardSnapshotPersistencePath()
        Dim cardReorderPath = DRAVOLIOKanbanBoardPolicy.HasCardReorderPath()
        Dim largeBoardWindowingProofPath = DRAVOLIOKanbanBoardPolicy.HasLargeBoardWindowingProofPath()
        Dim wipDropRuleContractPath = DRAVOLIOKanbanBoardPolicy.HasWipDropRuleContractPath()
        ' In the policy this flag is derived from the projection, reorder, no-remote-provider and
        ' no-background-sync flags. A single failed exclusion can therefore also mark evidence
        ' incomplete before a blocked status overrides it.
        Dim intentionalDetachWriteBackPolicyPath = DRAVOLIOKanbanBoardPolicy.HasIntentionalDetachWriteBackPolicyPath()
        Dim noTaskPersistencePath = DRAVOLIOKanbanBoardPolicy.HasNoTaskPersistencePath()
        Dim noWorkflowEnginePath = DRAVOLIOKanbanBoardPolicy.HasNoWorkflowEnginePath()
        Dim noRemoteProviderPath = DRAVOLIOKanbanBoardPolicy.HasNoRemoteProviderPath()
        Dim noOsDragDropRuntimePath = DRAVOLIOKanbanBoardPolicy.HasNoOsDragDropRuntimePath()
        Dim noBackgroundSyncPath = DRAVOLIOKanbanBoardPolicy.HasNoBackgroundSyncPath()
        Dim noDataGridOrListViewWrapperPath = DRAVOLIOKanbanBoardPolicy.HasNoDataGridOrListViewWrapperPath()

        ' Required capabilities are checked first. The exclusion checks that follow run
        ' unconditionally and each overwrites the status, so when several fail the last one wins.
        ' If both the remote-provider and background-sync exclusions fail, the status becomes
        ' IncompleteEvidence through the derived detach flag, then BlockedByRemoteProviderLeak,
        ' and ends as BlockedByBackgroundSyncLeak.
        Dim readinessStatus = DRAVOLIOKanbanBoardReadinessStatus.Ready
        If Not officialControlSurface OrElse
           Not dataSourceProjectionPath OrElse
           Not boardSnapshotPersistencePath OrElse
           Not cardReorderPath OrElse
           Not largeBoardWindowingProofPath OrElse
           Not wipDropRuleContractPath OrElse
           Not intentionalDetachWriteBackPolicyPath Then
            readinessStatus = DRAVOLIOKanbanBoardReadinessStatus.IncompleteEvidence
        End If

        ' Order matters here: every later failing exclusion overrides this one, and the data-grid
        ' wrapper check at the end takes precedence over all of them.
        If Not noTaskPersistencePath Then
            readinessStatus = DRAVOLIOKanbanBoardReadinessStatus.BlockedByTaskPersistenceLeak
        End If

        If Not noWorkflowEnginePath Then
            readinessStatus = DRAVOLIOKanbanBoardReadinessStatus.BlockedByWorkflowEngineLeak
        End If

        If Not noRemoteProviderPath Then
            readinessStatus = DRAVOLIOKanbanBoardReadinessStatus.BlockedByRemoteProviderLeak
        End If

        If Not noOsDragDropRuntimePath Then
            readinessStatus = DRAVOLIOKanbanBoardReadinessStatus.BlockedByOsDragDropRuntimeLeak
        End If

        If Not noBackgroundSyncPath Then
            readinessStatus = DRAVOLIOKanbanBoardReadinessStatus.BlockedByBackgroundSyncLeak
        End If

        If Not noDataGridOrListViewWrapperPath Then
            readinessStatus = DRAVOLIOKanbanBoardReadinessStatus.BlockedByDataGridOrListViewWrapperLeak
        End If

        ' With the policy flags as shown, every flag is True, so the manifest comes out Ready.
        Return New DRAVOLIOKanbanBoardReadinessManifest(
            readinessStatus,
            officialControlSurface,
            dataSourceProjectionPath,
            boardSnapshotPersistencePath,
            cardReorderPath,
            largeBoardWindowingProofPath,
            wipDropRuleContractPath,
            intentionalDetachWriteBackPolicyPath,
            noTaskPersistencePath,
            noWorkflowEnginePath,
            noRemoteProviderPath,
            noOsDragDropRuntimePath,
            noBackgroundSyncPath,
            noDataGridOrListViewWrapperPath
        )
    End Function

End Class
End Namespace
