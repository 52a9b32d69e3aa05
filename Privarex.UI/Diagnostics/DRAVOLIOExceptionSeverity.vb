Namespace Diagnostics

    Friend Enum DRAVOLIOExceptionSeverity
        ''' <summary>
        ''' Recoverable is zero, so an unset severity reads as the mildest one. Assign a higher
        ''' value explicitly.
        ''' </summary>
        Recoverable
        BoundaryFailure
        CriticalStateTransition
    End Enum

    ''' <summary>
    ''' Says how a caught exception is handled. It is a separate axis from DRAVOLIOExceptionSeverity.
    ''' </summary>
    Friend Enum DRAVOLIOExceptionHandlingCategory
        Recoverable
        DiagnosticOnly
        RenderFallback
        InputBoundary
        DisposeCleanup
        LifecycleBreaking
        NativeInterop
        FileSystemBoundary
        ClipboardBoundary
        TextShapingFallback
    End Enum

End Namespace
