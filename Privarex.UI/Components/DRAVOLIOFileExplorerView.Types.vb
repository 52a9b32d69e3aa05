Imports Privarex.UI.Graph
Imports SkiaSharp

Namespace Components

    ' #UI-Behavior: The popup receives the view anchor rect, current view mode, and mutual-exclusion authority; the view owns positioning and final mode assignment.
    Friend NotInheritable Class DRAVOLIOFileExplorerViewModeRequestedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Anchor and current mode are fixed at construction.
        ''' </summary>
        Friend Sub New(anchorRectPx As SKRect, currentViewMode As DRAVOLIOListViewMode)
            _AnchorRectPx = anchorRectPx
            _CurrentViewMode = currentViewMode
        End Sub

        Friend ReadOnly Property AnchorRectPx As SKRect

        Friend ReadOnly Property CurrentViewMode As DRAVOLIOListViewMode

        ''' <summary>
        ''' The only settable member, so a handler can mark the request consumed.
        ''' </summary>
        Friend Property Handled As Boolean

    End Class

End Namespace
