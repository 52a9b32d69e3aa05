' Read-only contract that hands a scroll bar renderer four typed theme parts (channel, cap, thumb
' and metrics); the Advanced browsing attribute keeps it out of default editor completion lists.
Imports System.ComponentModel

Namespace Scroll.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASScrollTheme

        ReadOnly Property Channel As DRAVOLIOScrollChannelTheme
        ReadOnly Property Cap As DRAVOLIOScrollCapTheme
        ReadOnly Property Thumb As DRAVOLIOScrollThumbTheme
        ReadOnly Property Metrics As DRAVOLIOScrollMetricsTheme

    End Interface
End Namespace
