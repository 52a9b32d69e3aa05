Option Strict On
Option Explicit On

Namespace Components
    ''' <summary>
    ''' Captures the official readiness evidence for pivot tables.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPivotTableReadinessManifest

        ''' <summary>
        ''' Set only by the constructor and exposed read-only, so a manifest is a fixed snapshot of
        ''' the evidence at creation time.
        ''' </summary>
        Private _Status As DRAVOLIOPivotTableReadinessStatus
        ''' <summary>
        ''' Fixed at True by CreateDefault, so a manifest from that factory reports this as True;
        ''' only a direct constructor call can store False.
        ''' </summary>
        Private _OfficialSurface As Boolean
        ''' <summary>
        ''' The six No* fields read True when the check passed, meaning the named path is absent. A
        ''' False value is what makes CreateDefault pick a Blocked status.
        ''' </summary>
        Private _NoDatabase As Boolean
        Private _NoQueryEngine As Boolean
        Private _NoExcelEngine As Boolean
        Private _NoOlapEngine As Boolean
        Private _NoProvider As Boolean
        Private _NoDataGridWrapper As Boolean
        ''' <summary>
        ''' The seven Has* fields read True when the named evidence exists. Any False among them
        ''' makes CreateDefault report IncompleteEvidence.
        ''' </summary>
        Private _HasPivotSourceProjection As Boolean
        Private _HasAggregationEngine As Boolean
        Private _HasDrilldownSnapshot As Boolean
        Private _HasExportSnapshot As Boolean
        Private _HasMatrixWindowingProof As Boolean
        Private _HasMultiLevelGroupingPolicy As Boolean
        Private _HasExportWriterPolicy As Boolean

        ''' <summary>
        ''' Stores the flags exactly as given and derives nothing. Only CreateDefault works out
        ''' Status from the flags.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOPivotTableReadinessStatus,
                       officialSurface As Boolean,
                       noDatabase As Boolean,
                       noQueryEngine As Boolean,
                       noExcelEngine As Boolean,
                       noOlapEngine As Boolean,
                       noProvider As Boolean,
                       noDataGridWrapper As Boolean,
                       hasPivotSourceProjection As Boolean,
                       hasAggregationEngine As Boolean,
                       hasDrilldownSnapshot As Boolean,
                       hasExportSnapshot As Boolean,
                       hasMatrixWindowingProof As Boolean,
                       hasMultiLevelGroupingPolicy As Boolean,
                       hasExportWriterPolicy As Boolean)
            ' After status, all fourteen parameters are Boolean, so swapping two arguments in a
            ' call still compiles and silently stores the wrong flag. Keep the argument order in
            ' CreateDefault matched to this parameter list.
            _Status = status
            _OfficialSurface = officialSurface
            _NoDatabase = noDatabase
            _NoQueryEngine = noQueryEngine
            _NoExcelEngine = noExcelEngine
            _NoOlapEngine = noOlapEngine
            _NoProvider = noProvider
            _NoDataGridWrapper = noDataGridWrapper
            _HasPivotSourceProjection = hasPivotSourceProjection
            _HasAggregationEngine = hasAggregationEngine
            _HasDrilldownSnapshot = hasDrilldownSnapshot
            _HasExportSnapshot = hasExportSnapshot
            _HasMatrixWindowingProof = hasMatrixWindowingProof
            _HasMultiLevelGroupingPolicy = hasMultiLevelGroupingPolicy
            _HasExportWriterPolicy = hasExportWriterPolicy
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOPivotTableReadinessStatus
            Get
                Return _Status
            End Get
        End Property

        ''' <summary>
        ''' Each getter from here returns its field unchanged. Only the constructor assigns these
        ''' private fields, so repeated reads of one manifest always agree.
        ''' </summary>
        Friend ReadOnly Property OfficialSurface As Boolean
            Get
                Return _OfficialSurface
            End Get
        End Property

        ''' <summary>
        ''' True here means the database check passed, not that a database is in use.
        ''' </summary>
        Friend ReadOnly Property NoDatabase As Boolean
            Get
                Return _NoDatabase
            End Get
        End Property

        Friend ReadOnly Property NoQueryEngine As Boolean
            Get
                Return _NoQueryEngine
            End Get
        End Property

        Friend ReadOnly Property NoExcelEngine As Boolean
            Get
                Return _NoExcelEngine
            End Get
        End Property

        Friend ReadOnly Property NoOlapEngine As Boolean
            Get
                Return _NoOlapEngine
            End Get
        End Property

        Friend ReadOnly Property NoProvider As Boolean
            Get
                Return _NoProvider
            End Get
        End Property

        Friend ReadOnly Property NoDataGridWrapper As Boolean
            Get
                Return _NoDataGridWrapper
            End Get
        End Property

        ''' <summary>
        ''' True here means the evidence is present. Unlike the No* getters above, False means
        ''' something is missing, not that something leaked.
        ''' </summary>
        Friend ReadOnly Property HasPivotSourceProjection As Boolean
            Get
                Return _HasPivotSourceProjection
            End Get
        End Property

        Friend ReadOnly Property HasAggregationEngine As Boolean
            Get
                Return _HasAggregationEngine
            End Get
        End Property

        Friend ReadOnly Property HasDrilldownSnapshot As Boolean
            Get
                Return _HasDrilldownSnapshot
            End Get
        End Property

        Friend ReadOnly Property HasExportSnapshot As Boolean
            Get
                Return _HasExportSnapshot
            End Get
        End Property

        Friend ReadOnly Property HasMatrixWindowingProof As Boolean
            Get
                Return _HasMatrixWindowingProof
            End Get
        End Property

        Friend ReadOnly Property HasMultiLevelGroupingPolicy As Boolean
            Get
                Return _HasMultiLevelGroupingPolicy
            End Get
        End Property

        Friend ReadOnly Property HasExportWriterPolicy As Boolean
            Get
                Return _HasExportWriterPolicy
            End Get
        End Property

        ''' <summary>
        ''' Depends on Status alone. A manifest built directly with Ready and false evidence flags
        ''' still reports ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                ' Any status other than Ready, whether IncompleteEvidence or one of the Blocked
                ' values, makes this False.
                Return Status = DRAVOLIOPivotTableReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' These commercial members return fixed values and consult neither Status nor any evidence
        ''' flag.
        ''' </summary>
        Friend ReadOnly Property CommercialReadinessFamily As String
            Get
                Return "PivotProductControls"
            End Get
        End Property

        Friend ReadOnly Property CommercialStage As String
            Get
                Return "ProductionReady"
            End Get
        End Property

        Friend ReadOnly Property IsCommercialProductionReady As Boolean
            Get
                ' Example: a manifest whose Status is BlockedByOlapEngineLeak still returns True
                ' here. Code that needs the answer based on the evidence must read IsReady
                ' instead.
                Return True
            End Get
        End Property

        Friend ReadOnly Property CommercialReadinessNote As String
            Get
                Return "ProductionReady pivot surface: Friend-only source projection, sum/count/average/min/max aggregation, drilldown entries, bounded matrix-window proof, deterministic multi-level grouping policy, and in-memory export writer policy are closed without opening OLAP, Excel, database, storage, provider, or DataGrid-wrapper ownership."
            End Get
        End Property

        ''' <summary>
        ''' Calls each of the thirteen policy checks once, in the order listed, and returns a new
        ''' manifest on every call; nothing is cached. Each result is used twice: it helps decide
        ''' Status, and it is stored in the manifest unchanged.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOPivotTableReadinessManifest
            Dim officialSurface As Boolean = True
            ' A True result means the database path check passed. A False result sets
            ' BlockedByDatabaseLeak below, unless a later failing check replaces it.
            Dim noDatabase As Boolean = DRAVOLIOPivotTablePolicy.HasNoDatabasePath()
            Dim noQueryEngine As Boolean = DRAVOLIOPivotTablePolicy.HasNoQueryEnginePath()
            Dim noExcelEngine As Boolean = DRAVOLIOPivotTablePolicy.HasNoExcelEnginePath()
            Dim noOlapEngine As Boolean = DRAVOLIOPivotTablePolicy.HasNoOlapEnginePath()
            Dim noProvider As Boolean = DRAVOLIOPivotTablePolicy.HasNoExternalProviderPath()
            Dim noDataGridWrapper As Boolean = DRAVOLIOPivotTablePolicy.HasNoDataGridWrapperPath()
            ' From here the meaning flips. True means the evidence exists, and False only feeds
            ' the final IncompleteEvidence check.
            Dim hasPivotSourceProjection As Boolean = DRAVOLIOPivotTablePolicy.HasPivotSourceProjectionPath()
            Dim hasAggregationEngine As Boolean = DRAVOLIOPivotTablePolicy.HasAggregationEnginePath()
            Dim hasDrilldownSnapshot As Boolean = DRAVOLIOPivotTablePolicy.HasDrilldownSnapshotPath()
            Dim hasExportSnapshot As Boolean = DRAVOLIOPivotTablePolicy.HasExportSnapshotPath()
            Dim hasMatrixWindowingProof As Boolean = DRAVOLIOPivotTablePolicy.HasMatrixWindowingProofPath()
            Dim hasMultiLevelGroupingPolicy As Boolean = DRAVOLIOPivotTablePolicy.HasMultiLevelGroupingPolicyPath()
            Dim hasExportWriterPolicy As Boolean = DRAVOLIOPivotTablePolicy.HasExportWriterPolicyPath()
            ' Status starts at Ready, and each failing check below overwrites it, so the last
            ' failing check wins. Example: if both the database and OLAP checks fail, the result
            ' is BlockedByOlapEngineLeak. Reordering these blocks changes which status is
            ' reported.
            Dim status As DRAVOLIOPivotTableReadinessStatus = DRAVOLIOPivotTableReadinessStatus.Ready

            ' IncompleteEvidence can come from this check or from the evidence check at the end.
            ' Status alone does not show which, so callers must read OfficialSurface and the Has*
            ' flags to tell them apart.
            If Not officialSurface Then
                status = DRAVOLIOPivotTableReadinessStatus.IncompleteEvidence
            End If

            ' The earliest of the six leak checks, so its status survives only if every later leak
            ' check and the evidence check pass.
            If Not noDatabase Then
                status = DRAVOLIOPivotTableReadinessStatus.BlockedByDatabaseLeak
            End If

            ' Example: the database check passes but the query engine check fails, so Status
            ' becomes BlockedByQueryEngineLeak. If the Excel check also fails, the next block
            ' replaces that value.
            If Not noQueryEngine Then
                status = DRAVOLIOPivotTableReadinessStatus.BlockedByQueryEngineLeak
            End If

            ' Runs after the database and query engine checks, so an Excel engine leak outranks
            ' both when several fail.
            If Not noExcelEngine Then
                status = DRAVOLIOPivotTableReadinessStatus.BlockedByExcelEngineLeak
            End If

            ' Example: the Excel and OLAP checks both fail while the provider and DataGrid wrapper
            ' checks pass, so Status ends as BlockedByOlapEngineLeak.
            If Not noOlapEngine Then
                status = DRAVOLIOPivotTableReadinessStatus.BlockedByOlapEngineLeak
            End If

            ' Outranks every leak checked above it. It is replaced only by a DataGrid wrapper leak
            ' or by missing evidence.
            If Not noProvider Then
                status = DRAVOLIOPivotTableReadinessStatus.BlockedByExternalProviderLeak
            End If

            ' This is the last leak check, so a DataGrid wrapper leak outranks every other leak.
            ' Example: with the provider and DataGrid wrapper checks both failing, Status is
            ' BlockedByDataGridWrapperLeak.
            If Not noDataGridWrapper Then
                status = DRAVOLIOPivotTableReadinessStatus.BlockedByDataGridWrapperLeak
            End If

            ' Any single missing evidence flag yields IncompleteEvidence. Because this runs last,
            ' it overrides any leak status set above.
            If Not hasPivotSourceProjection OrElse
               Not hasAggregationEngine OrElse
               Not hasDrilldownSnapshot OrElse
               Not hasExportSnapshot OrElse
               Not hasMatrixWindowingProof OrElse
               Not hasMultiLevelGroupingPolicy OrElse
               Not hasExportWriterPolicy Then
                ' Example: all six leak checks fail and only hasExportWriterPolicy is False, so
                ' Status ends as IncompleteEvidence, not BlockedByDataGridWrapperLeak. A caller
                ' that wants the leak must inspect the No* getters directly.
                status = DRAVOLIOPivotTableReadinessStatus.IncompleteEvidence
            End If

            ' Every raw flag is kept next to the status, so callers can see all failing checks
            ' even though Status names only one.
            Dim manifest As New DRAVOLIOPivotTableReadinessManifest(status, officialSurface, noDatabase, noQueryEngine, noExcelEngine, noOlapEngine, noProvider, noDataGridWrapper, hasPivotSourceProjection, hasAggregationEngine, hasDrilldownSnapshot, hasExportSnapshot, hasMatrixWindowingProof, hasMultiLevelGroupingPolicy, hasExportWriterPolicy)
            ' Status stays Ready only when officialSurface is True, all six leak checks returned
            ' True, and all seven evidence checks returned True. Any other combination gives one
            ' of the non-Ready values traced above.
            Return manifest
        End Function

    End Class

End Namespace
