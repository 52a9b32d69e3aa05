Namespace Components
    ''' <summary>
    ''' Readiness flags plus a status derived from them.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAppliedFiltersBarReadinessManifest
        ''' <summary>
        ''' Values are stored as given; only CreateDefault derives the status from the flags.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOAppliedFiltersBarReadinessStatus, hasOfficialSurface As Boolean, hasRtlAwareLayout As Boolean, hasNoQueryExecutionPath As Boolean, hasNoProviderSynchronizationPath As Boolean, hasNoSavedViewStoragePath As Boolean, hasNoDataGridOwnershipPath As Boolean, hasMouseFocusRingSuppressed As Boolean)
            ' Nothing here ties the status to the seven flags, so a manifest built directly can
            ' pair Ready with a false flag.
            _Status = status
            _HasOfficialSurface = hasOfficialSurface
            _HasRtlAwareLayout = hasRtlAwareLayout
            _HasNoQueryExecutionPath = hasNoQueryExecutionPath
            _HasNoProviderSynchronizationPath = hasNoProviderSynchronizationPath
            _HasNoSavedViewStoragePath = hasNoSavedViewStoragePath
            _HasNoDataGridOwnershipPath = hasNoDataGridOwnershipPath
            _HasMouseFocusRingSuppressed = hasMouseFocusRingSuppressed
        End Sub

        ''' <summary>
        ''' These read-only auto-properties are set only by the constructor, so a manifest does not
        ''' change after it is built.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOAppliedFiltersBarReadinessStatus
        Friend ReadOnly Property HasOfficialSurface As Boolean
        Friend ReadOnly Property HasRtlAwareLayout As Boolean
        ''' <summary>
        ''' The HasNo flags are true in the passing state: true means the named path is absent.
        ''' </summary>
        Friend ReadOnly Property HasNoQueryExecutionPath As Boolean
        Friend ReadOnly Property HasNoProviderSynchronizationPath As Boolean
        Friend ReadOnly Property HasNoSavedViewStoragePath As Boolean
        Friend ReadOnly Property HasNoDataGridOwnershipPath As Boolean
        Friend ReadOnly Property HasMouseFocusRingSuppressed As Boolean

        ''' <summary>
        ''' Checks run in order and each failing one overwrites the status, so the last failure
        ''' wins. A mouse focus ring failure outranks all others; IncompleteEvidence ranks lowest.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOAppliedFiltersBarReadinessManifest
            ' Set locally rather than taken from the policy.
            Dim officialSurface As Boolean = True
            Dim rtlAwareLayout As Boolean = True
            ' Each policy query is called once and its result is kept, so the returned flags are
            ' the same values the status was derived from.
            Dim noQueryExecutionPath As Boolean = DRAVOLIOAppliedFiltersBarPolicy.HasNoQueryExecutionPath()
            Dim noProviderSynchronizationPath As Boolean = DRAVOLIOAppliedFiltersBarPolicy.HasNoProviderSynchronizationPath()
            Dim noSavedViewStoragePath As Boolean = DRAVOLIOAppliedFiltersBarPolicy.HasNoSavedViewStoragePath()
            Dim noDataGridOwnershipPath As Boolean = DRAVOLIOAppliedFiltersBarPolicy.HasNoDataGridOwnershipPath()
            Dim mouseFocusRingSuppressed As Boolean = DRAVOLIOAppliedFiltersBarPolicy.HasMouseFocusRingSuppressed()
            ' Ready is only the starting value, and it is returned only if every check below
            ' passes.
            Dim readinessStatus As DRAVOLIOAppliedFiltersBarReadinessStatus = DRAVOLIOAppliedFiltersBarReadinessStatus.Ready
            ' This check uses OrElse, so either flag being false sets IncompleteEvidence.
            If Not officialSurface OrElse Not rtlAwareLayout Then readinessStatus = DRAVOLIOAppliedFiltersBarReadinessStatus.IncompleteEvidence
            If Not noQueryExecutionPath Then readinessStatus = DRAVOLIOAppliedFiltersBarReadinessStatus.BlockedByQueryExecutionLeak
            If Not noProviderSynchronizationPath Then readinessStatus = DRAVOLIOAppliedFiltersBarReadinessStatus.BlockedByProviderSyncLeak
            If Not noSavedViewStoragePath Then readinessStatus = DRAVOLIOAppliedFiltersBarReadinessStatus.BlockedBySavedViewStorageLeak
            If Not noDataGridOwnershipPath Then readinessStatus = DRAVOLIOAppliedFiltersBarReadinessStatus.BlockedByDataGridOwnershipLeak
            ' Status names only one cause even when several checks fail; the flags passed below
            ' still record every failure.
            If Not mouseFocusRingSuppressed Then readinessStatus = DRAVOLIOAppliedFiltersBarReadinessStatus.BlockedByMouseFocusRingLeak
            ' All seven flags are Booleans passed by position, so their order must match the
            ' constructor's parameters, because a swap would still compile.
            Return New DRAVOLIOAppliedFiltersBarReadinessManifest(readinessStatus, officialSurface, rtlAwareLayout, noQueryExecutionPath, noProviderSynchronizationPath, noSavedViewStoragePath, noDataGridOwnershipPath, mouseFocusRingSuppressed)
        End Function
    End Class
End Namespace
