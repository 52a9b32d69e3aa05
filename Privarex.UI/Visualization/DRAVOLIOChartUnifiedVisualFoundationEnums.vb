' Declares integer enums for a chart's readiness status, its chart kind and its visual primitive
' kinds; each one reserves zero for Empty or Unknown.
Namespace Visualization
Friend Enum DRAVOLIOChartFoundationStatus
    Empty = 0
    InvalidDefinition = 1
    MissingViewport = 2
    MissingSeries = 3
    MissingData = 4
    UnsupportedChartKind = 5
    ''' <summary>
    ''' PartiallyReady comes after Ready numerically, so numeric order does not track readiness.
    ''' </summary>
    Ready = 6
    PartiallyReady = 7
End Enum

Friend Enum DRAVOLIOChartKind
    Unknown = 0
    Line = 1
    Bar = 2
    Pie = 3
    Donut = 4
    Kpi = 5
    Sparkline = 6
End Enum

Friend Enum DRAVOLIOChartVisualPrimitiveKind
    Unknown = 0
    Bar = 1
    LineSegment = 2
    LinePoint = 3
    PieSlice = 4
    DonutSlice = 5
    KpiValue = 6
    KpiTrend = 7
    SparklineSegment = 8
    SparklinePoint = 9
End Enum
End Namespace
