' Holds an immutable set of dashboard metric rows with a source name and derives readiness flags
' from which kinds of row are available. Each Has...Metrics property looks rows up by kind through
' GetMetric. ReadyForReadOnlyDisplay and ReadyForBaselineAwareDisplay combine those checks with
' two fixed foundation flags.
Namespace DiagnosticsDashboard
    Friend NotInheritable Class DRAVOLIODiagnosticsDashboardSnapshot

        Private ReadOnly _metrics As DRAVOLIODiagnosticsDashboardMetric()
        Private _SourceName As String

        Friend Sub New(metrics As DRAVOLIODiagnosticsDashboardMetric(), sourceName As String)
            ' A Nothing array becomes empty and Nothing entries are dropped, so every later lambda
            ' can dereference metric. ToArray also gives the snapshot its own array, unaffected by
            ' later changes to the caller's array.
            _metrics = If(metrics, New DRAVOLIODiagnosticsDashboardMetric(-1) {}).Where(Function(metric) metric IsNot Nothing).ToArray()
            _SourceName = If(sourceName, String.Empty)
        End Sub

        Friend ReadOnly Property SourceName As String
            Get
                Return _SourceName
            End Get
        End Property

        Friend ReadOnly Property Metrics As DRAVOLIODiagnosticsDashboardMetric()
            Get
                ' Clone returns a shallow copy. Callers may replace or reorder entries without
                ' altering the snapshot, but the metric objects themselves are shared.
                Return CType(_metrics.Clone(), DRAVOLIODiagnosticsDashboardMetric())
            End Get
        End Property

        Friend ReadOnly Property MetricCount As Integer
            Get
                Return _metrics.Length
            End Get
        End Property

        ''' <summary>
        ''' These fixed values feed ReadyForReadOnlyDisplay; as written they never block readiness.
        ''' </summary>
        Friend ReadOnly Property IsReadOnlyFoundation As Boolean
            Get
                Return True
            End Get
        End Property

        Friend ReadOnly Property HasHeavyUiSurface As Boolean
            Get
                Return False
            End Get
        End Property

        Friend ReadOnly Property HasRenderMetrics As Boolean
            Get
                ' Both render rows must be available. With builder output, that means at least one
                ' completed frame and at least one render-stage sample.
                Return HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.RenderTime) AndAlso
                       HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.RenderStageTime)
            End Get
        End Property

        Friend ReadOnly Property HasLayoutMetrics As Boolean
            Get
                Return HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.LayoutPasses)
            End Get
        End Property

        Friend ReadOnly Property HasElementMetrics As Boolean
            Get
                Return HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.ElementCount)
            End Get
        End Property

        Friend ReadOnly Property HasVirtualizationMetrics As Boolean
            Get
                ' The measurement-count and cache-request rows are not required here. The ratio
                ' row also needs a nonzero item count, so an empty item list keeps this false.
                Return HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.VirtualizedItemCount) AndAlso
                       HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.VirtualizedRealizedCount) AndAlso
                       HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.VirtualizationRealizationRatio)
            End Get
        End Property

        Friend ReadOnly Property HasBaselineBenchmarkMetrics As Boolean
            Get
                Return HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkReadiness) AndAlso
                       HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkEntryCount) AndAlso
                       HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkReadyEntryCount) AndAlso
                       HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkWarningCount) AndAlso
                       HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkFailedCount)
            End Get
        End Property

        Friend ReadOnly Property WarningMetricCount As Integer
            Get
                ' Counts IsWarning regardless of IsAvailable, so an unavailable row whose warning
                ' flag is set still counts.
                Return _metrics.Where(Function(metric) metric.IsWarning).Count()
            End Get
        End Property

        Friend ReadOnly Property HasWarnings As Boolean
            Get
                Return WarningMetricCount > 0
            End Get
        End Property

        Friend ReadOnly Property ReadyForBaselineAwareDisplay As Boolean
            Get
                ' Adds the five baseline rows on top of the base readiness check.
                Return ReadyForReadOnlyDisplay AndAlso HasBaselineBenchmarkMetrics
            End Get
        End Property

        Friend ReadOnly Property ReadyForReadOnlyDisplay As Boolean
            Get
                ' Slow-frame, invalidation and baseline rows do not affect this check, and element
                ' count requires supplied layout facts.
                Return IsReadOnlyFoundation AndAlso
                       Not HasHeavyUiSurface AndAlso
                       HasRenderMetrics AndAlso
                       HasLayoutMetrics AndAlso
                       HasElementMetrics AndAlso
                       HasVirtualizationMetrics
            End Get
        End Property

        Friend Function GetMetric(kind As DRAVOLIODiagnosticsDashboardMetricKind) As DRAVOLIODiagnosticsDashboardMetric
            ' Returns Nothing when no row of that kind exists; if a kind were repeated, only the
            ' first row would be seen.
            Return _metrics.FirstOrDefault(Function(metric) metric.Kind = kind)
        End Function

        Private Function HasAvailableMetric(kind As DRAVOLIODiagnosticsDashboardMetricKind) As Boolean
            Dim metric = GetMetric(kind)
            Return metric IsNot Nothing AndAlso metric.IsAvailable
        End Function

    End Class
End Namespace
