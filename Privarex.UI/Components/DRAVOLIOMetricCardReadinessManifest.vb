' Records a readiness status for the metric card together with the boolean facts it was derived
' from. CreateDefault gathers those facts from the policy's HasNo functions, sets the status from
' them, and passes everything into the immutable constructor. Because each shown HasNo function
' returns True and the official-surface flag is fixed to True, the default manifest comes out
' Ready. The public constructor lets other code build a manifest with any mix of status and flags,
' since it does not check that they agree.
Option Strict On
Option Explicit On
Option Infer On

Namespace Components

    Friend NotInheritable Class DRAVOLIOMetricCardReadinessManifest

        Friend ReadOnly Property Status As DRAVOLIOMetricCardReadinessStatus

        Friend ReadOnly Property HasOfficialControlSurface As Boolean

        Friend ReadOnly Property HasNoMetricStoragePath As Boolean

        Friend ReadOnly Property HasNoAnalyticsCollectionPath As Boolean

        Friend ReadOnly Property HasNoTelemetryRefreshLoop As Boolean

        Friend ReadOnly Property HasNoChartEnginePath As Boolean

        Friend ReadOnly Property HasNoDashboardCompositionPath As Boolean

        Friend Sub New(status As DRAVOLIOMetricCardReadinessStatus, hasOfficialControlSurface As Boolean, hasNoMetricStoragePath As Boolean, hasNoAnalyticsCollectionPath As Boolean, hasNoTelemetryRefreshLoop As Boolean, hasNoChartEnginePath As Boolean, hasNoDashboardCompositionPath As Boolean)
            _Status = status
            _HasOfficialControlSurface = hasOfficialControlSurface
            _HasNoMetricStoragePath = hasNoMetricStoragePath
            _HasNoAnalyticsCollectionPath = hasNoAnalyticsCollectionPath
            _HasNoTelemetryRefreshLoop = hasNoTelemetryRefreshLoop
            _HasNoChartEnginePath = hasNoChartEnginePath
            _HasNoDashboardCompositionPath = hasNoDashboardCompositionPath
        End Sub

        ''' <summary>
        ''' Builds the manifest from the current policy answers rather than from stored data, so
        ''' changing a policy function changes the status that comes out here.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOMetricCardReadinessManifest
            Dim officialSurface = True
            Dim noMetricStorage = DRAVOLIOMetricCardPolicy.HasNoMetricStoragePath()
            Dim noAnalyticsCollection = DRAVOLIOMetricCardPolicy.HasNoAnalyticsCollectionPath()
            Dim noTelemetryRefresh = DRAVOLIOMetricCardPolicy.HasNoTelemetryRefreshLoop()
            Dim noChartEngine = DRAVOLIOMetricCardPolicy.HasNoChartEnginePath()
            Dim noDashboardComposition = DRAVOLIOMetricCardPolicy.HasNoDashboardCompositionPath()

            ' The status starts as Ready; a missing surface or dashboard fact lowers it to
            ' IncompleteEvidence, and any failed leak check replaces that with a Blocked status.
            Dim readinessStatus = DRAVOLIOMetricCardReadinessStatus.Ready
            If Not officialSurface OrElse Not noDashboardComposition Then
                readinessStatus = DRAVOLIOMetricCardReadinessStatus.IncompleteEvidence
            End If
            ' The checks run in sequence and each one overwrites the status, so when several facts
            ' fail, the last one wins: a failed chart-engine check reports
            ' BlockedByChartEngineLeak even if storage also failed.
            If noMetricStorage = False Then
                readinessStatus = DRAVOLIOMetricCardReadinessStatus.BlockedByMetricStorageLeak
            End If
            If noAnalyticsCollection = False Then
                readinessStatus = DRAVOLIOMetricCardReadinessStatus.BlockedByAnalyticsCollectionLeak
            End If
            If noTelemetryRefresh = False Then
                readinessStatus = DRAVOLIOMetricCardReadinessStatus.BlockedByTelemetryRefreshLoop
            End If
            If noChartEngine = False Then
                readinessStatus = DRAVOLIOMetricCardReadinessStatus.BlockedByChartEngineLeak
            End If

            Return New DRAVOLIOMetricCardReadinessManifest(
                readinessStatus,
                officialSurface,
                noMetricStorage,
                noAnalyticsCollection,
                noTelemetryRefresh,
                noChartEngine,
                noDashboardComposition
            )
        End Function

    End Class

End Namespace
