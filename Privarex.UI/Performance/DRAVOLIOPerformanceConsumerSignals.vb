' Identifies which consumer emits a performance signal and which cache it concerns, and both lists
' open with Generic at 0.
Namespace Performance

    Friend Enum DRAVOLIOPerformanceConsumerKind
        Generic
        Control
        ScrollAdapter
        ScrollRepeatClock
        ComboBox
        DropDownMenu
        DropDownList
        ContextMenu
        ListBox
        ListView
        TreeView
        TileBox
        DataGrid
        DataView
        TextInput
        TopBar
        FloatRuntime
        OverlayContent
        FilePicker
        FileExplorer
        IconResolver
        MotionConsumer
        VirtualizationConsumer
        ThemeSystem
    End Enum

    Friend Enum DRAVOLIOPerformanceCacheKind
        Generic
        TopBarStatic
        ''' <summary>
        ''' IconResolver is 2 here but 20 in the consumer kind list, so convert between the two by
        ''' name.
        ''' </summary>
        IconResolver
        VirtualizationMeasurement
        DataGridColumnViewport
        DataGridSummary
        TextInputLayout
    End Enum

End Namespace
