' Names the nine performance budget areas, from Frame 0 to ConsumerPressure 8.
Namespace Performance

    Friend Enum DRAVOLIOPerformanceBudgetKind
        Frame
        MotionClock
        RenderStage
        Scheduler
        Cache
        AsyncLoad
        Virtualization
        NativeControlSync
        ConsumerPressure
    End Enum

End Namespace
