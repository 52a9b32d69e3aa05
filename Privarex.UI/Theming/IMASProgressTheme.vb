' Progress theme: metrics, plus track, fill and text parts, each a typed read-only theme object.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASProgressTheme

        ReadOnly Property Metrics As DRAVOLIOProgressMetricsTheme
        ReadOnly Property Track As DRAVOLIOProgressTrackTheme
        ReadOnly Property Fill As DRAVOLIOProgressFillTheme
        ReadOnly Property Text As DRAVOLIOProgressTextTheme

    End Interface
End Namespace
