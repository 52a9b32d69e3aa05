' Holds the fixed values a split view uses to size and draw itself: default titles and pane texts,
' dimensions in device-independent pixels, pane-ratio limits with keyboard step sizes, and alpha
' bytes for fill, stroke and text layers. Every member is a compile-time constant and the class
' cannot be instantiated, so callers read the values straight from the type.
Namespace Components
Friend NotInheritable Class SplitViewTokens

    Private Sub New()
    End Sub

    Friend Const DefaultTitle As String = "Split view"
    Friend Const DefaultLeftPaneTitle As String = "Navigation"
    Friend Const DefaultContentPaneTitle As String = "Content"
    Friend Const DefaultRightPaneTitle As String = "Details"
    Friend Const DefaultLeftPaneText As String = "Use this pane for filters, sections, or navigation context."
    Friend Const DefaultContentPaneText As String = "Primary workspace content belongs here."
    Friend Const DefaultRightPaneText As String = "Use this pane for preview, properties, or supporting detail."
    Friend Const BoundaryText As String = "Visual split surface only — content hosting, routing, persistence, and dock engines stay outside."

    ''' <summary>
    ''' The preferred 900 by 460 size sits above the 520 by 280 minimum, and width is also capped at
    ''' 1400.
    ''' </summary>
    Friend Const PreferredWidthDip As Single = 900F
    Friend Const PreferredHeightDip As Single = 460F
    Friend Const MinWidthDip As Single = 520F
    Friend Const MinHeightDip As Single = 280F
    Friend Const MaxWidthDip As Single = 1400F
    Friend Const PaddingDip As Single = 18F
    Friend Const HeaderHeightDip As Single = 38F
    Friend Const FooterHeightDip As Single = 30F
    Friend Const PaneGapDip As Single = 12F
    Friend Const DividerHitWidthDip As Single = 16F
    Friend Const DividerGripHalfWidthDip As Single = 7F
    Friend Const DividerGripRetainHalfWidthDip As Single = 8.5F
    Friend Const DividerVisualWidthDip As Single = 5F
    Friend Const PaneRadiusDip As Single = 18F
    Friend Const CollapseStripWidthDip As Single = 46F
    Friend Const PanePaddingDip As Single = 14F
    Friend Const ChipHeightDip As Single = 22F

    ''' <summary>
    ''' The defaults 0.26 and 0.28 add up to 0.54 of the width, and each lies between the 0.14
    ''' minimum and the 0.42 maximum. The gate's snapshot check uses the same 0.14 floor.
    ''' </summary>
    Friend Const DefaultLeftRatio As Single = 0.26F
    Friend Const DefaultRightRatio As Single = 0.28F
    Friend Const MinPaneRatio As Single = 0.14F
    Friend Const MaxPaneRatio As Single = 0.42F
    ''' <summary>
    ''' Two side panes at the 0.42 maximum would add up to 0.84, which is above this 0.70 combined
    ''' cap.
    ''' </summary>
    Friend Const MaxCombinedSideRatio As Single = 0.70F
    ''' <summary>
    ''' Crossing the 0.14 to 0.42 range takes 14 presses at the small 0.02 step, or about five at
    ''' the large 0.06 step.
    ''' </summary>
    Friend Const KeyboardRatioStep As Single = 0.02F
    Friend Const KeyboardLargeRatioStep As Single = 0.06F

    ''' <summary>
    ''' Alpha bytes run from 0 (fully transparent) to 255 (opaque).
    ''' </summary>
    Friend Const SurfaceFillAlpha As Byte = 34
    Friend Const SurfaceStrokeAlpha As Byte = 44
    Friend Const PaneFillAlpha As Byte = 24
    Friend Const PaneStrokeAlpha As Byte = 46
    Friend Const PaneHoverAlpha As Byte = 34
    Friend Const DividerTrackAlpha As Byte = 34
    Friend Const DividerAlpha As Byte = 105
    Friend Const DividerHoverAlpha As Byte = 160
    Friend Const DividerActiveAlpha As Byte = 210
    Friend Const ChipFillAlpha As Byte = 28
    Friend Const TextAlpha As Byte = 236
    Friend Const MutedTextAlpha As Byte = 172
    Friend Const FooterFillAlpha As Byte = 18
    Friend Const FooterStrokeAlpha As Byte = 34
    Friend Const FooterTextAlpha As Byte = 150

End Class
End Namespace
