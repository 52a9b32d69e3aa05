' Converts the explorer's content rectangle into pixel rectangles for a toolbar strip, a pane
' host, and a tree pane, splitter and list pane side by side. The calls build on each other in
' order. CreateBaseLayout snaps the content and clears the rest, ApplyToolbarLayout splits off the
' toolbar and its gap, and CalculatePaneLayout divides the pane host, falling back to the content
' when no pane host was set. Sizes are constants in device-independent units, multiplied by the
' dpi value and a layout scale clamped to 0.62–1.22. A rectangle that cannot fit is left empty
' rather than made negative.
Imports System
Imports Privarex.UI.General
Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOFileExplorerLayoutCalculator

    ''' <summary>
    ''' Dimensions in device-independent units; each is multiplied by dpi times the normalized
    ''' layout scale to get pixels.
    ''' </summary>
    Friend Const ToolbarHeightDip As Single = 34.0F
    Friend Const ToolbarGapDip As Single = 5.0F
    Friend Const SplitterGripWidthDip As Single = 12.0F
    Friend Const MinPaneWidthDip As Single = 176.0F
    Friend Const PreferredTreePaneWidthDip As Single = 286.0F
    Friend Const MaxDefaultTreePaneWidthDip As Single = 326.0F

    ''' <summary>
    ''' The grip is the wider of the fixed grip width and the requested gap, with NaN, infinite or
    ''' negative gaps treated as zero. For example, at dpi 1.5 and scale 1, a gap of 16 gives 24
    ''' pixels, while a gap of 4 gives 18.
    ''' </summary>
    Friend Shared Function ResolveSplitterGripWidthPx(ByVal splitGapDip As Single,
                                                      ByVal dpi As Single,
                                                      Optional ByVal layoutScale As Single = 1.0F) As Single
        dpi = PixelSnap.SafeDpi(dpi)
        Dim normalizedScale As Single = NormalizeScale(layoutScale)
        Dim dpiScale As Single = dpi * normalizedScale

        Dim gap As Single = splitGapDip
        If Single.IsNaN(gap) OrElse Single.IsInfinity(gap) OrElse gap < 0 Then
            gap = 0.0F
        End If

        Return Math.Max(6.0F * dpiScale, Math.Max(SplitterGripWidthDip, gap) * dpiScale)
    End Function

    ''' <summary>
    ''' The outer and content rectangles both get the snapped input. Every derived rectangle is
    ''' emptied, so a layout reused from an earlier pass carries no stale parts.
    ''' </summary>
    Friend Function CreateBaseLayout(ByVal contentRectPx As SKRect, ByVal dpi As Single) As DRAVOLIOFileExplorerLayout
        dpi = PixelSnap.SafeDpi(dpi)

        Dim layout As New DRAVOLIOFileExplorerLayout
        Dim snappedContent As SKRect = PixelSnap.SnapRectHalf(contentRectPx)
        layout.OuterRectPx = snappedContent
        layout.ContentRectPx = snappedContent
        layout.HeaderRectPx = SKRect.Empty
        layout.ToolbarRectPx = SKRect.Empty
        layout.PaneHostRectPx = SKRect.Empty
        layout.UsableRectPx = SKRect.Empty
        layout.TreeRectPx = SKRect.Empty
        layout.ListRectPx = SKRect.Empty
        layout.SplitterRectPx = SKRect.Empty
        layout.SplitterCenterXPx = 0.0F
        Return layout
    End Function

    ''' <summary>
    ''' Returns the updated layout, which callers should keep instead of relying on the argument.
    ''' </summary>
    Friend Function ApplyToolbarLayout(ByVal layout As DRAVOLIOFileExplorerLayout,
                                       ByVal dpi As Single,
                                       Optional ByVal layoutScale As Single = 1.0F) As DRAVOLIOFileExplorerLayout
        dpi = PixelSnap.SafeDpi(dpi)
        Dim dpiScale As Single = dpi * NormalizeScale(layoutScale)
        layout.HeaderRectPx = SKRect.Empty
        layout.ToolbarRectPx = SKRect.Empty
        layout.PaneHostRectPx = SKRect.Empty

        Dim snappedContent As SKRect = PixelSnap.SnapRectHalf(layout.ContentRectPx)
        ' Content one pixel or less in either direction leaves no room for anything, so the
        ' content itself is emptied.
        If snappedContent.Width <= 1.0F OrElse snappedContent.Height <= 1.0F Then
            layout.ContentRectPx = SKRect.Empty
            Return layout
        End If

        Dim toolbarHeightPx As Single = Math.Max(24.0F * dpiScale, ToolbarHeightDip * dpiScale)
        Dim toolbarGapPx As Single = Math.Max(0.0F, ToolbarGapDip * dpiScale)
        ' At dpi 1 and scale 1 the toolbar needs 34 plus a 5 gap plus 4 slack. Content 43 pixels
        ' tall or shorter therefore drops the toolbar and gives the whole area to the panes.
        If snappedContent.Height <= toolbarHeightPx + toolbarGapPx + 4.0F Then
            layout.ToolbarRectPx = SKRect.Empty
            layout.PaneHostRectPx = snappedContent
            Return layout
        End If

        layout.ToolbarRectPx = PixelSnap.SnapRectHalf(New SKRect(snappedContent.Left,
                                                     snappedContent.Top,
                                                     snappedContent.Right,
                                                     snappedContent.Top + toolbarHeightPx))

        layout.PaneHostRectPx = PixelSnap.SnapRectHalf(New SKRect(snappedContent.Left,
                                                          layout.ToolbarRectPx.Bottom + toolbarGapPx,
                                                          snappedContent.Right,
                                                          snappedContent.Bottom))
        Return layout
    End Function

    ''' <summary>
    ''' Takes the tree share as a ratio of the width left after the splitter, then keeps both panes
    ''' at their minimum where the width allows.
    ''' </summary>
    Friend Function CalculatePaneLayout(ByVal layout As DRAVOLIOFileExplorerLayout,
                                        ByVal dpi As Single,
                                        ByVal treeWidthRatio As Single,
                                        ByVal splitGapDip As Single,
                                        Optional ByVal layoutScale As Single = 1.0F) As DRAVOLIOFileExplorerLayout
        dpi = PixelSnap.SafeDpi(dpi)
        Dim dpiScale As Single = dpi * NormalizeScale(layoutScale)
        Dim paneHostRect As SKRect = layout.PaneHostRectPx

        ' A pane host one pixel or less in either direction, as when no toolbar pass ran, is
        ' replaced by the content rectangle.
        If paneHostRect.Width <= 1.0F OrElse paneHostRect.Height <= 1.0F Then
            paneHostRect = layout.ContentRectPx
        End If

        paneHostRect = PixelSnap.SnapRectHalf(paneHostRect)

        ' UsableRectPx is set before any early return, so callers get the area the panes would
        ' occupy even when the split is abandoned.
        layout.UsableRectPx = paneHostRect
        layout.TreeRectPx = SKRect.Empty
        layout.ListRectPx = SKRect.Empty
        layout.SplitterRectPx = SKRect.Empty
        layout.SplitterCenterXPx = 0.0F

        If paneHostRect.Width <= 1.0F OrElse paneHostRect.Height <= 1.0F Then
            Return layout
        End If

        ' NaN or infinite ratios fall back to 0.3, and the ratio is then held between 0.18 and
        ' 0.82.
        Dim requestedTreeRatio As Single = treeWidthRatio
        If Single.IsNaN(requestedTreeRatio) OrElse Single.IsInfinity(requestedTreeRatio) Then
            requestedTreeRatio = 0.3F
        End If
        If requestedTreeRatio < 0.18F Then
            requestedTreeRatio = 0.18F
        End If
        If requestedTreeRatio > 0.82F Then
            requestedTreeRatio = 0.82F
        End If

        Dim splitGapPx As Single = ResolveSplitterGripWidthPx(splitGapDip,
                                                              dpi,
                                                              layoutScale)
        Dim minPanePx As Single = Math.Max(48.0F * dpiScale, MinPaneWidthDip * dpiScale)
        Dim preferredTreePx As Single = Math.Max(minPanePx, PreferredTreePaneWidthDip * dpiScale)
        Dim maxDefaultTreePx As Single = Math.Max(preferredTreePx, MaxDefaultTreePaneWidthDip * dpiScale)
        Dim totalUsableWidthPx As Single = paneHostRect.Width - splitGapPx
        If totalUsableWidthPx <= 2.0F Then
            Return layout
        End If

        Dim treePanelWidth As Single
        ' When the panes cannot both reach their minimum, only a 40-unit floor on each side
        ' applies. For example, 300 usable pixels at ratio 0.3 give a 90-pixel tree, bounded
        ' between 40 and 260.
        If totalUsableWidthPx < minPanePx * 2.0F Then
            treePanelWidth = totalUsableWidthPx * requestedTreeRatio
            treePanelWidth = Math.Max(40.0F * dpiScale, treePanelWidth)
            treePanelWidth = Math.Min(totalUsableWidthPx - 40.0F * dpiScale, treePanelWidth)
        Else
            treePanelWidth = totalUsableWidthPx * requestedTreeRatio
            treePanelWidth = Math.Max(minPanePx, treePanelWidth)
            treePanelWidth = Math.Min(totalUsableWidthPx - minPanePx, treePanelWidth)

            ' For modest ratios on wide hosts, the tree stays between the preferred and maximum
            ' default widths. At dpi 1 a 1000-pixel host leaves 988 usable: ratio 0.45 gives
            ' 444.6, capped to 326, and ratio 0.2 gives 197.6, raised to 286.
            If requestedTreeRatio <= 0.45F AndAlso totalUsableWidthPx >= maxDefaultTreePx + minPanePx Then
                treePanelWidth = Math.Min(treePanelWidth, maxDefaultTreePx)
                treePanelWidth = Math.Max(treePanelWidth, Math.Min(preferredTreePx, totalUsableWidthPx - minPanePx))
            End If
        End If

        If treePanelWidth <= 1.0F Then
            Return layout
        End If

        ' The splitter starts at the tree's right edge and spans the grip width, and the list
        ' begins where it ends. With a 326-pixel tree and a 12-pixel grip, the center lies 332
        ' pixels from the left.
        Dim splitterStartX As Single = paneHostRect.Left + treePanelWidth
        Dim splitterEndX As Single = splitterStartX + splitGapPx
        Dim splitterCenterX As Single = (splitterStartX + splitterEndX) * 0.5F

        layout.TreeRectPx = PixelSnap.SnapRectHalf(New SKRect(paneHostRect.Left,
                                                     paneHostRect.Top,
                                                     splitterStartX,
                                                     paneHostRect.Bottom))

        layout.SplitterRectPx = PixelSnap.SnapRectHalf(New SKRect(splitterStartX,
                                                          paneHostRect.Top,
                                                          splitterEndX,
                                                          paneHostRect.Bottom))

        layout.ListRectPx = PixelSnap.SnapRectHalf(New SKRect(splitterEndX,
                                                      paneHostRect.Top,
                                                      paneHostRect.Right,
                                                      paneHostRect.Bottom))
        layout.SplitterCenterXPx = splitterCenterX

        ' Snapping can shrink a pane to a pixel or less. In that case the split is dropped
        ' entirely and only the usable rectangle remains.
        If layout.TreeRectPx.Width <= 1.0F OrElse layout.ListRectPx.Width <= 1.0F Then
            layout.TreeRectPx = SKRect.Empty
            layout.ListRectPx = SKRect.Empty
            layout.SplitterRectPx = SKRect.Empty
            layout.SplitterCenterXPx = 0.0F
            Return layout
        End If

        Return layout
    End Function

    ''' <summary>
    ''' Invalid or non-positive scales mean 1; other values are held between 0.62 and 1.22.
    ''' </summary>
    Private Shared Function NormalizeScale(ByVal value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
            Return 1.0F
        End If

        Return Math.Max(0.62F, Math.Min(1.22F, value))
    End Function

End Class
End Namespace
