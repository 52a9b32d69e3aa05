' Bundles three Single size values for a progress bar: minimum height, corner radius and minimum
' visible fill width, each stored unchanged.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOProgressMetricsTheme

        Friend ReadOnly MinHeightDip As Single
        Friend ReadOnly CornerRadiusDip As Single
        Friend ReadOnly MinimumVisibleFillWidthDip As Single

        ''' <summary>
        ''' No range checks are made, so zero or negative values pass straight through. A default
        ''' instance holds zero in all three fields.
        ''' </summary>
        Friend Sub New(minHeightDip As Single, cornerRadiusDip As Single, minimumVisibleFillWidthDip As Single)

            Me.MinHeightDip = minHeightDip
            Me.CornerRadiusDip = cornerRadiusDip
            Me.MinimumVisibleFillWidthDip = minimumVisibleFillWidthDip

        End Sub

    End Structure
End Namespace
