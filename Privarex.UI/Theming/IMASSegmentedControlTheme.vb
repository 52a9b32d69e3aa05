' Segmented control theme: track, indicator and text, each a typed read-only part.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASSegmentedControlTheme

        ReadOnly Property Track As DRAVOLIOSegmentedControlTrackTheme
        ReadOnly Property Indicator As DRAVOLIOSegmentedControlIndicatorTheme
        ReadOnly Property Text As DRAVOLIOSegmentedControlTextTheme

    End Interface
End Namespace
