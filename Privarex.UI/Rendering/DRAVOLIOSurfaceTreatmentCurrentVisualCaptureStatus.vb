' Outcome of capturing the current visual for a surface treatment: two captured results, two
' blocked results, and Unknown at 0.
Namespace Rendering

    Friend Enum DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus
        Unknown
        CapturedLowRiskSurfaceVisualDefault
        CapturedLowRiskSurfaceVisualDefaultWithFrameStrengthCoverage
        BlockedLegacyPainterRequiresCapture
        BlockedByIncompleteResolution
    End Enum

End Namespace
