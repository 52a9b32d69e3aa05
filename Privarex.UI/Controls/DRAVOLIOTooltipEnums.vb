Namespace Controls

    ''' <summary>
    ''' Vertical alignment used by component options that need a smaller surface than the shared layout engine.
    ''' </summary>
    Public Enum DRAVOLIOVerticalAlignment
        ''' <summary>
        ''' Top is zero and therefore the default alignment.
        ''' </summary>
        Top
        Center
        Bottom
    End Enum

    ''' <summary>
    ''' Ready is zero, so a never-assigned status reads as Ready.
    ''' </summary>
    Friend Enum DRAVOLIOTooltipReadinessStatus
        Ready
        MissingVisualPolicy
        MissingDelayPolicy
        MissingRtlTextPolicy
        MissingFloatRuntimeBoundary
        BlockedByPublicTooltipContentRoute
        BlockedByParallelTooltipService
    End Enum

End Namespace
