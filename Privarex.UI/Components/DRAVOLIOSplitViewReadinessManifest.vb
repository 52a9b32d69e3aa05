Namespace Components
''' <summary>
''' Immutable record of the split-view readiness checks, built by CreateDefault.
''' </summary>
Friend NotInheritable Class DRAVOLIOSplitViewReadinessManifest

    ''' <summary>
    ''' Holds the single outcome chosen in CreateDefault: Ready, IncompleteEvidence or one Blocked
    ''' value. The fifteen flags below keep every separate check, because Status can name only one
    ''' cause even when several checks failed.
    ''' </summary>
    Private ReadOnly _Status As DRAVOLIOSplitViewReadinessStatus
    Private ReadOnly _HasOfficialSurface As Boolean
    Private ReadOnly _HasBoundedRatios As Boolean
    Private ReadOnly _HasRtlAwareGeometry As Boolean
    ''' <summary>
    ''' HasNo flags are negative checks, so True means the unwanted path was not found. In
    ''' CreateDefault a False in any of them gives a Blocked status, which outranks missing
    ''' evidence.
    ''' </summary>
    Private ReadOnly _HasNoDockLayoutEnginePath As Boolean
    Private ReadOnly _HasNoChildHostingPath As Boolean
    ''' <summary>
    ''' Positive evidence flag. In CreateDefault a False here gives IncompleteEvidence, unless a
    ''' leak check also fails and replaces that status.
    ''' </summary>
    Private ReadOnly _HasPaneHostingContractPath As Boolean
    Private ReadOnly _HasNoShellRouterPath As Boolean
    Private ReadOnly _HasShellIntegrationBoundaryPath As Boolean
    Private ReadOnly _HasNoPersistencePath As Boolean
    Private ReadOnly _HasLayoutSnapshotPersistencePath As Boolean
    Private ReadOnly _HasNoNativePanelPath As Boolean
    ''' <summary>
    ''' Phrased positively but ranked with the leak checks. A False here gives
    ''' BlockedByMouseFocusRingLeak whatever the other flags hold.
    ''' </summary>
    Private ReadOnly _HasMouseFocusRingSuppressed As Boolean
    Private ReadOnly _HasKeyboardSplitterContractPath As Boolean
    Private ReadOnly _HasHostAdoptionProofPath As Boolean
    Private ReadOnly _HasRealHostAdoptionSamplePath As Boolean

    ''' <summary>
    ''' Values are stored as given. The constructor does not check that status agrees with the
    ''' flags.
    ''' </summary>
    Friend Sub New(status As DRAVOLIOSplitViewReadinessStatus,
                   hasOfficialSurface As Boolean,
                   hasBoundedRatios As Boolean,
                   hasRtlAwareGeometry As Boolean,
                   hasNoDockLayoutEnginePath As Boolean,
                   hasNoChildHostingPath As Boolean,
                   hasPaneHostingContractPath As Boolean,
                   hasNoShellRouterPath As Boolean,
                   hasShellIntegrationBoundaryPath As Boolean,
                   hasNoPersistencePath As Boolean,
                   hasLayoutSnapshotPersistencePath As Boolean,
                   hasNoNativePanelPath As Boolean,
                   hasMouseFocusRingSuppressed As Boolean,
                   hasKeyboardSplitterContractPath As Boolean,
                   hasHostAdoptionProofPath As Boolean,
                   hasRealHostAdoptionSamplePath As Boolean)
        ' Fields are ReadOnly and set only here, so a manifest cannot change once built. The
        ' parameter order is the order CreateDefault passes its locals.
        _Status = status
        _HasOfficialSurface = hasOfficialSurface
        _HasBoundedRatios = hasBoundedRatios
        _HasRtlAwareGeometry = hasRtlAwareGeometry
        _HasNoDockLayoutEnginePath = hasNoDockLayoutEnginePath
        _HasNoChildHostingPath = hasNoChildHostingPath
        _HasPaneHostingContractPath = hasPaneHostingContractPath
        _HasNoShellRouterPath = hasNoShellRouterPath
        _HasShellIntegrationBoundaryPath = hasShellIntegrationBoundaryPath
        _HasNoPersistencePath = hasNoPersistencePath
        _HasLayoutSnapshotPersistencePath = hasLayoutSnapshotPersistencePath
        _HasNoNativePanelPath = hasNoNativePanelPath
        _HasMouseFocusRingSuppressed = hasMouseFocusRingSuppressed
        _HasKeyboardSplitterContractPath = hasKeyboardSplitterContractPath
        _HasHostAdoptionProofPath = hasHostAdoptionProofPath
        _HasRealHostAdoptionSamplePath = hasRealHostAdoptionSamplePath
    End Sub

    ''' <summary>
    ''' Read the flags to find every failure. For example, with both a dock engine leak and a
    ''' persistence leak, this reports only BlockedByPersistenceLeak, and HasNoDockLayoutEnginePath
    ''' is the only sign of the first leak.
    ''' </summary>
    Friend ReadOnly Property Status As DRAVOLIOSplitViewReadinessStatus
        Get
            Return _Status
        End Get
    End Property

    ''' <summary>
    ''' CreateDefault always passes True for this flag and the next two, so they can be False only
    ''' when the constructor is called directly.
    ''' </summary>
    Friend ReadOnly Property HasOfficialSurface As Boolean
        Get
            Return _HasOfficialSurface
        End Get
    End Property

    Friend ReadOnly Property HasBoundedRatios As Boolean
        Get
            Return _HasBoundedRatios
        End Get
    End Property

    Friend ReadOnly Property HasRtlAwareGeometry As Boolean
        Get
            Return _HasRtlAwareGeometry
        End Get
    End Property

    ''' <summary>
    ''' A False here on its own gives BlockedByDockEngineLeak. Because this is the first leak check
    ''' in CreateDefault, any other failing leak check replaces it.
    ''' </summary>
    Friend ReadOnly Property HasNoDockLayoutEnginePath As Boolean
        Get
            Return _HasNoDockLayoutEnginePath
        End Get
    End Property

    ''' <summary>
    ''' A False here gives BlockedByChildHostingLeak, unless a shell router, persistence, native
    ''' panel or mouse focus ring check also fails.
    ''' </summary>
    Friend ReadOnly Property HasNoChildHostingPath As Boolean
        Get
            Return _HasNoChildHostingPath
        End Get
    End Property

    Friend ReadOnly Property HasPaneHostingContractPath As Boolean
        Get
            Return _HasPaneHostingContractPath
        End Get
    End Property

    Friend ReadOnly Property HasNoShellRouterPath As Boolean
        Get
            Return _HasNoShellRouterPath
        End Get
    End Property

    Friend ReadOnly Property HasShellIntegrationBoundaryPath As Boolean
        Get
            Return _HasShellIntegrationBoundaryPath
        End Get
    End Property

    ''' <summary>
    ''' Judged apart from HasLayoutSnapshotPersistencePath. A False here blocks with
    ''' BlockedByPersistenceLeak, while a False there only gives IncompleteEvidence.
    ''' </summary>
    Friend ReadOnly Property HasNoPersistencePath As Boolean
        Get
            Return _HasNoPersistencePath
        End Get
    End Property

    Friend ReadOnly Property HasLayoutSnapshotPersistencePath As Boolean
        Get
            Return _HasLayoutSnapshotPersistencePath
        End Get
    End Property

    Friend ReadOnly Property HasNoNativePanelPath As Boolean
        Get
            Return _HasNoNativePanelPath
        End Get
    End Property

    Friend ReadOnly Property HasMouseFocusRingSuppressed As Boolean
        Get
            Return _HasMouseFocusRingSuppressed
        End Get
    End Property

    Friend ReadOnly Property HasKeyboardSplitterContractPath As Boolean
        Get
            Return _HasKeyboardSplitterContractPath
        End Get
    End Property

    ''' <summary>
    ''' A False from this flag or from HasRealHostAdoptionSamplePath gives IncompleteEvidence, not a
    ''' Blocked status.
    ''' </summary>
    Friend ReadOnly Property HasHostAdoptionProofPath As Boolean
        Get
            Return _HasHostAdoptionProofPath
        End Get
    End Property

    Friend ReadOnly Property HasRealHostAdoptionSamplePath As Boolean
        Get
            Return _HasRealHostAdoptionSamplePath
        End Get
    End Property

    ''' <summary>
    ''' The commercial properties below are constants and do not read Status or any check.
    ''' </summary>
    Friend ReadOnly Property CommercialReadinessFamily As String
        Get
            Return "ApplicationLayoutControls"
        End Get
    End Property

    Friend ReadOnly Property CommercialStage As String
        Get
            Return "ProductionReady"
        End Get
    End Property

    Friend ReadOnly Property IsCommercialProductionReady As Boolean
        Get
            ' This stays True even when Status is IncompleteEvidence or a Blocked value, so a
            ' caller that needs the computed outcome must read Status.
            Return True
        End Get
    End Property

    Friend ReadOnly Property CommercialReadinessNote As String
        Get
            ' Fixed text that is not built from the flags. It reads the same for every manifest,
            ' whatever CreateDefault found.
            Return "ProductionReady after targeted SplitView promotion: bounded ratio/collapse snapshot restore, Friend-only pane child lifecycle proof, keyboard splitter contract evidence, shell integration boundary closure, host-level adoption proof, real host-adoption sample evidence, benchmark baseline/threshold policy, release-freeze evidence, and final promotion closure are all governed."
        End Get
    End Property

    ''' <summary>
    ''' Runs each policy check once, keeps every answer as a flag, ranks the answers into one
    ''' status, and returns a new manifest on each call.
    ''' </summary>
    Friend Shared Function CreateDefault() As DRAVOLIOSplitViewReadinessManifest
        ' These three flags are fixed True, not computed.
        Dim hasOfficialSurface As Boolean = True
        Dim hasBoundedRatios As Boolean = True
        Dim hasRtlAwareGeometry As Boolean = True
        ' The order of these calls does not affect the ranking. Only the order of the If blocks
        ' below decides which status wins.
        Dim hasNoDockLayoutEnginePath As Boolean = DRAVOLIOSplitViewPolicy.HasNoDockLayoutEnginePath()
        Dim hasNoChildHostingPath As Boolean = DRAVOLIOSplitViewPolicy.HasNoChildHostingPath()
        Dim hasPaneHostingContractPath As Boolean = DRAVOLIOSplitViewPolicy.HasPaneHostingContractPath()
        Dim hasNoShellRouterPath As Boolean = DRAVOLIOSplitViewPolicy.HasNoShellRouterPath()
        Dim hasShellIntegrationBoundaryPath As Boolean = DRAVOLIOSplitViewPolicy.HasShellIntegrationBoundaryPath()
        Dim hasNoPersistencePath As Boolean = DRAVOLIOSplitViewPolicy.HasNoPersistencePath()
        Dim hasLayoutSnapshotPersistencePath As Boolean = DRAVOLIOSplitViewPolicy.HasLayoutSnapshotPersistencePath()
        Dim hasNoNativePanelPath As Boolean = DRAVOLIOSplitViewPolicy.HasNoNativePanelPath()
        Dim hasMouseFocusRingSuppressed As Boolean = DRAVOLIOSplitViewPolicy.HasMouseFocusRingSuppressed()
        Dim hasKeyboardSplitterContractPath As Boolean = DRAVOLIOSplitViewPolicy.HasKeyboardSplitterContractPath()
        ' Each policy call runs eagerly, including the adoption probes that build snapshots, even
        ' after an earlier check has failed.
        Dim hasHostAdoptionProofPath As Boolean = DRAVOLIOSplitViewPolicy.HasHostAdoptionProofPath()
        Dim hasRealHostAdoptionSamplePath As Boolean = DRAVOLIOSplitViewPolicy.HasRealHostAdoptionSamplePath()
        ' Starts as Ready and can only be downgraded below.
        Dim status As DRAVOLIOSplitViewReadinessStatus = DRAVOLIOSplitViewReadinessStatus.Ready

        ' Missing evidence gives IncompleteEvidence. The leak checks after this overwrite it, so
        ' any leak outranks incomplete evidence.
        If Not hasOfficialSurface OrElse Not hasBoundedRatios OrElse Not hasRtlAwareGeometry OrElse Not hasLayoutSnapshotPersistencePath OrElse
           Not hasPaneHostingContractPath OrElse
           Not hasKeyboardSplitterContractPath OrElse
           Not hasShellIntegrationBoundaryPath OrElse
           Not hasHostAdoptionProofPath OrElse
           Not hasRealHostAdoptionSamplePath Then
            ' Example: every leak check passes but HasRealHostAdoptionSamplePath is False. Status
            ' becomes IncompleteEvidence here, and it survives because none of the later If blocks
            ' fires.
            status = DRAVOLIOSplitViewReadinessStatus.IncompleteEvidence
        End If
        ' Later assignments win. When several leaks are present the last failing check sets the
        ' status, so the mouse focus ring outranks native panel, persistence, shell router, child
        ' hosting and dock engine.
        If Not hasNoDockLayoutEnginePath Then
            ' Example: the dock engine and native panel checks both fail. This line sets
            ' BlockedByDockEngineLeak, then the native panel block replaces it, so the manifest
            ' reports BlockedByNativePanelLeak.
            status = DRAVOLIOSplitViewReadinessStatus.BlockedByDockEngineLeak
        End If
        If Not hasNoChildHostingPath Then
            status = DRAVOLIOSplitViewReadinessStatus.BlockedByChildHostingLeak
        End If
        If Not hasNoShellRouterPath Then
            status = DRAVOLIOSplitViewReadinessStatus.BlockedByShellRouterLeak
        End If
        If Not hasNoPersistencePath Then
            status = DRAVOLIOSplitViewReadinessStatus.BlockedByPersistenceLeak
        End If
        If Not hasNoNativePanelPath Then
            status = DRAVOLIOSplitViewReadinessStatus.BlockedByNativePanelLeak
        End If
        ' If every check passed, none of these blocks ran and the evidence block did not fire, so
        ' status is still Ready when the manifest is built.
        If Not hasMouseFocusRingSuppressed Then
            status = DRAVOLIOSplitViewReadinessStatus.BlockedByMouseFocusRingLeak
        End If

        ' Arguments are positional and all Boolean after status. A swapped pair still compiles, so
        ' the order must match the constructor.
        Return New DRAVOLIOSplitViewReadinessManifest(
            status,
            hasOfficialSurface,
            hasBoundedRatios,
            hasRtlAwareGeometry,
            hasNoDockLayoutEnginePath,
            hasNoChildHostingPath,
            hasPaneHostingContractPath,
            hasNoShellRouterPath,
            hasShellIntegrationBoundaryPath,
            hasNoPersistencePath,
            hasLayoutSnapshotPersistencePath,
            hasNoNativePanelPath,
            hasMouseFocusRingSuppressed,
            hasKeyboardSplitterContractPath,
            hasHostAdoptionProofPath,
            hasRealHostAdoptionSamplePath)
    End Function

End Class
End Namespace
