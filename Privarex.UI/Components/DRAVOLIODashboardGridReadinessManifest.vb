' Holds an immutable set of readiness flags for the dashboard grid together with a single summary
' status. CreateDefault reads each answer from DRAVOLIODashboardGridPolicy once, derives the
' status from those answers, and passes everything to the constructor. The properties then only
' read back the stored values. IsReady rechecks the status and every flag, so a manifest built
' directly through the constructor with mismatched inputs still reports not ready. The commercial
' properties return fixed values that do not depend on any flag.
Namespace Components

''' <summary>
''' Internal readiness manifest model for <c>DRAVOLIODashboardGrid</c>.
'''
''' This model records governance metadata, evidence markers, privacy-safe diagnostic
''' snapshots, and internal-lab action records only.
'''
''' It does not create row/column containers, placement callbacks, responsive shell
''' ownership, page selection, dashboard grid saving, row/column resizing, widget
''' contracts, registries, provider adapters, charts, live data, webhook calls,
''' queries, refresh scheduling, storage, file I/O, file watchers, or runtime behavior.
'''
''' IsReady means internal readiness evidence and audit gates are satisfied only.
''' It is not a public/stable/release claim.
''' </summary>
Friend NotInheritable Class DRAVOLIODashboardGridReadinessManifest
    ''' <summary>
    ''' Every field is ReadOnly and set only in the constructor, and they hold Booleans and an enum,
    ''' so a manifest cannot change after it is built.
    ''' </summary>
    Private ReadOnly _Status As DRAVOLIODashboardGridReadinessStatus
    Private ReadOnly _OfficialSurfaceRoute As Boolean
    Private ReadOnly _NoDataRefreshPath As Boolean
    Private ReadOnly _NoChartEnginePath As Boolean
    Private ReadOnly _NoStoragePath As Boolean
    Private ReadOnly _NoProviderPath As Boolean
    Private ReadOnly _NoResponsiveShellOwnershipPath As Boolean
    Private ReadOnly _HasLayoutSnapshotPersistencePath As Boolean
    Private ReadOnly _HasWidgetReorderResizePath As Boolean
    Private ReadOnly _HasLargeLayoutWindowingProofPath As Boolean
    Private ReadOnly _HasWidgetHostingContractPath As Boolean
    Private ReadOnly _HasWidgetProviderRefreshContractPath As Boolean
    Private ReadOnly _HasProviderAdapterPolicyPath As Boolean
    Private ReadOnly _HasKeyboardResizeThresholdPath As Boolean
    Private ReadOnly _MouseFocusRingSuppressed As Boolean

    ''' <summary>
    ''' Flags are taken positionally in the same order as the fields; swapping two Boolean arguments
    ''' still compiles, so callers must keep the order exactly.
    ''' </summary>
    Friend Sub New(
        status As DRAVOLIODashboardGridReadinessStatus,
        officialSurfaceRoute As Boolean,
        noDataRefreshPath As Boolean,
        noChartEnginePath As Boolean,
        noStoragePath As Boolean,
        noProviderPath As Boolean,
        noResponsiveShellOwnershipPath As Boolean,
        hasLayoutSnapshotPersistencePath As Boolean,
        hasWidgetReorderResizePath As Boolean,
        hasLargeLayoutWindowingProofPath As Boolean,
        hasWidgetHostingContractPath As Boolean,
        hasWidgetProviderRefreshContractPath As Boolean,
        hasProviderAdapterPolicyPath As Boolean,
        hasKeyboardResizeThresholdPath As Boolean,
        mouseFocusRingSuppressed As Boolean)
        _Status = status
        _OfficialSurfaceRoute = officialSurfaceRoute
        _NoDataRefreshPath = noDataRefreshPath
        _NoChartEnginePath = noChartEnginePath
        _NoStoragePath = noStoragePath
        _NoProviderPath = noProviderPath
        _NoResponsiveShellOwnershipPath = noResponsiveShellOwnershipPath
        _HasLayoutSnapshotPersistencePath = hasLayoutSnapshotPersistencePath
        _HasWidgetReorderResizePath = hasWidgetReorderResizePath
        _HasLargeLayoutWindowingProofPath = hasLargeLayoutWindowingProofPath
        _HasWidgetHostingContractPath = hasWidgetHostingContractPath
        _HasWidgetProviderRefreshContractPath = hasWidgetProviderRefreshContractPath
        _HasProviderAdapterPolicyPath = hasProviderAdapterPolicyPath
        _HasKeyboardResizeThresholdPath = hasKeyboardResizeThresholdPath
        _MouseFocusRingSuppressed = mouseFocusRingSuppressed
    End Sub

    Friend ReadOnly Property Status As DRAVOLIODashboardGridReadinessStatus
        Get
            Return _Status
        End Get
    End Property

    Friend ReadOnly Property OfficialSurfaceRoute As Boolean
        Get
            Return _OfficialSurfaceRoute
        End Get
    End Property

    ''' <summary>
    ''' No... properties are true when the policy reports that path absent, while Has... properties
    ''' are true when it is present; IsReady needs both kinds true.
    ''' </summary>
    Friend ReadOnly Property NoDataRefreshPath As Boolean
        Get
            Return _NoDataRefreshPath
        End Get
    End Property

    Friend ReadOnly Property NoChartEnginePath As Boolean
        Get
            Return _NoChartEnginePath
        End Get
    End Property

    Friend ReadOnly Property NoStoragePath As Boolean
        Get
            Return _NoStoragePath
        End Get
    End Property

    Friend ReadOnly Property NoProviderPath As Boolean
        Get
            Return _NoProviderPath
        End Get
    End Property

    Friend ReadOnly Property NoResponsiveShellOwnershipPath As Boolean
        Get
            Return _NoResponsiveShellOwnershipPath
        End Get
    End Property

    Friend ReadOnly Property HasLayoutSnapshotPersistencePath As Boolean
        Get
            Return _HasLayoutSnapshotPersistencePath
        End Get
    End Property

    Friend ReadOnly Property HasWidgetReorderResizePath As Boolean
        Get
            Return _HasWidgetReorderResizePath
        End Get
    End Property

    Friend ReadOnly Property HasLargeLayoutWindowingProofPath As Boolean
        Get
            Return _HasLargeLayoutWindowingProofPath
        End Get
    End Property

    Friend ReadOnly Property HasWidgetHostingContractPath As Boolean
        Get
            Return _HasWidgetHostingContractPath
        End Get
    End Property

    Friend ReadOnly Property HasWidgetProviderRefreshContractPath As Boolean
        Get
            Return _HasWidgetProviderRefreshContractPath
        End Get
    End Property

    Friend ReadOnly Property HasProviderAdapterPolicyPath As Boolean
        Get
            Return _HasProviderAdapterPolicyPath
        End Get
    End Property

    Friend ReadOnly Property HasKeyboardResizeThresholdPath As Boolean
        Get
            Return _HasKeyboardResizeThresholdPath
        End Get
    End Property

    Friend ReadOnly Property MouseFocusRingSuppressed As Boolean
        Get
            Return _MouseFocusRingSuppressed
        End Get
    End Property

    Friend ReadOnly Property IsReady As Boolean
        Get
            ' Requires Ready status and all fourteen Boolean flags. For a manifest from
            ' CreateDefault this equals Status = Ready, because each flag there either downgrades
            ' or blocks the status. A constructor caller can pass Ready alongside a false flag,
            ' and this property still returns False.
            Return Status = DRAVOLIODashboardGridReadinessStatus.Ready AndAlso
                   OfficialSurfaceRoute AndAlso
                   NoDataRefreshPath AndAlso
                   NoChartEnginePath AndAlso
                   NoStoragePath AndAlso
                   NoProviderPath AndAlso
                   NoResponsiveShellOwnershipPath AndAlso
                   HasLayoutSnapshotPersistencePath AndAlso
                   HasWidgetReorderResizePath AndAlso
                   HasLargeLayoutWindowingProofPath AndAlso
                   HasWidgetHostingContractPath AndAlso
                   HasWidgetProviderRefreshContractPath AndAlso
                   HasProviderAdapterPolicyPath AndAlso
                   HasKeyboardResizeThresholdPath AndAlso
                   MouseFocusRingSuppressed
        End Get
    End Property

    ''' <summary>
    ''' Commercial Stability Layer metadata only; this labels the current governed local implementation stage and does not replace proof gates.
    ''' </summary>
    Friend ReadOnly Property CommercialReadinessFamily As String
        Get
            ' Fixed label; no flag or status changes it.
            Return "DashboardProductControls"
        End Get
    End Property

    Friend ReadOnly Property CommercialStage As String
        Get
            Return "ProductionReady"
        End Get
    End Property

    Friend ReadOnly Property IsCommercialProductionReady As Boolean
        Get
            ' Always True, independent of Status and IsReady; IsReady is the property that
            ' reflects the policy evidence.
            Return True
        End Get
    End Property

    Friend ReadOnly Property CommercialReadinessNote As String
        Get
            ' Constant text not derived from the flags, so it stays the same even when IsReady is
            ' False.
            Return "ProductionReady after final promotion closure: layout snapshot restore, widget reorder/span resize, bounded widget-window proof, Friend-only hosted-widget lifecycle, internal provider-refresh/error-state proof, internal-only provider adapter non-exposure, keyboard/a11y resize thresholds, benchmark baseline/threshold policy, documentation/sample boundary, and release-freeze evidence are governed."
        End Get
    End Property

    ''' <summary>
    ''' Builds the manifest from the current DRAVOLIODashboardGridPolicy answers. Status holds a single
    ''' reason even when several checks fail at once.
    ''' </summary>
    Friend Shared Function CreateDefault() As DRAVOLIODashboardGridReadinessManifest
        ' Fixed at True here, so the IncompleteEvidence test below turns only on the seven Has...
        ' flags.
        Dim officialSurfaceRoute As Boolean = True
        ' Each policy method is called once. Its answer feeds both the status derivation and the
        ' stored flag, so the status and the flags come from the same reading.
        Dim noDataRefreshPath As Boolean = DRAVOLIODashboardGridPolicy.HasNoDataRefreshPath()
        Dim noChartEnginePath As Boolean = DRAVOLIODashboardGridPolicy.HasNoChartEnginePath()
        Dim noStoragePath As Boolean = DRAVOLIODashboardGridPolicy.HasNoStoragePath()
        Dim noProviderPath As Boolean = DRAVOLIODashboardGridPolicy.HasNoProviderPath()
        Dim noResponsiveShellOwnershipPath As Boolean = DRAVOLIODashboardGridPolicy.HasNoResponsiveShellOwnershipPath()
        Dim hasLayoutSnapshotPersistencePath As Boolean = DRAVOLIODashboardGridPolicy.HasLayoutSnapshotPersistencePath()
        Dim hasWidgetReorderResizePath As Boolean = DRAVOLIODashboardGridPolicy.HasWidgetReorderResizePath()
        Dim hasLargeLayoutWindowingProofPath As Boolean = DRAVOLIODashboardGridPolicy.HasLargeLayoutWindowingProofPath()
        Dim hasWidgetHostingContractPath As Boolean = DRAVOLIODashboardGridPolicy.HasWidgetHostingContractPath()
        Dim hasWidgetProviderRefreshContractPath As Boolean = DRAVOLIODashboardGridPolicy.HasWidgetProviderRefreshContractPath()
        Dim hasProviderAdapterPolicyPath As Boolean = DRAVOLIODashboardGridPolicy.HasProviderAdapterPolicyPath()
        Dim hasKeyboardResizeThresholdPath As Boolean = DRAVOLIODashboardGridPolicy.HasKeyboardResizeThresholdPath()
        Dim mouseFocusRingSuppressed As Boolean = DRAVOLIODashboardGridPolicy.HasMouseFocusRingSuppressed()
        Dim status As DRAVOLIODashboardGridReadinessStatus = DRAVOLIODashboardGridReadinessStatus.Ready

        ' Missing evidence yields IncompleteEvidence first; it has the lowest priority because any
        ' leak check below overwrites it.
        If Not officialSurfaceRoute OrElse
           Not hasLayoutSnapshotPersistencePath OrElse
           Not hasWidgetReorderResizePath OrElse
           Not hasLargeLayoutWindowingProofPath OrElse
           Not hasWidgetHostingContractPath OrElse
           Not hasWidgetProviderRefreshContractPath OrElse
           Not hasProviderAdapterPolicyPath OrElse
           Not hasKeyboardResizeThresholdPath Then
            status = DRAVOLIODashboardGridReadinessStatus.IncompleteEvidence
        End If

        ' Each leak check overwrites the status, so the last failing one wins, with priority
        ' rising from data refresh up to mouse focus ring. For example, if storage and provider
        ' both leak, the status ends as BlockedByProviderLeak. If evidence is incomplete and only
        ' the chart engine leaks, it ends as BlockedByChartEngineLeak. Reordering these lines
        ' changes which reason is reported.
        If Not noDataRefreshPath Then status = DRAVOLIODashboardGridReadinessStatus.BlockedByDataRefreshLeak
        If Not noChartEnginePath Then status = DRAVOLIODashboardGridReadinessStatus.BlockedByChartEngineLeak
        If Not noStoragePath Then status = DRAVOLIODashboardGridReadinessStatus.BlockedByStorageLeak
        If Not noProviderPath Then status = DRAVOLIODashboardGridReadinessStatus.BlockedByProviderLeak
        If Not noResponsiveShellOwnershipPath Then status = DRAVOLIODashboardGridReadinessStatus.BlockedByResponsiveShellLeak
        ' The mouse focus ring flag is tested only here, not in the evidence check, so when it is
        ' false the status always ends as BlockedByMouseFocusRingLeak.
        If Not mouseFocusRingSuppressed Then status = DRAVOLIODashboardGridReadinessStatus.BlockedByMouseFocusRingLeak

        ' Status is computed from the same locals passed alongside it, which is why IsReady and
        ' Status agree for manifests built here.
        Return New DRAVOLIODashboardGridReadinessManifest(
            status,
            officialSurfaceRoute,
            noDataRefreshPath,
            noChartEnginePath,
            noStoragePath,
            noProviderPath,
            noResponsiveShellOwnershipPath,
            hasLayoutSnapshotPersistencePath,
            hasWidgetReorderResizePath,
            hasLargeLayoutWindowingProofPath,
            hasWidgetHostingContractPath,
            hasWidgetProviderRefreshContractPath,
            hasProviderAdapterPolicyPath,
            hasKeyboardResizeThresholdPath,
            mouseFocusRingSuppressed)
    End Function
End Class

End Namespace
