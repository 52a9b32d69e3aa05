Imports SkiaSharp

Namespace Components
''' <summary>
''' Raised by DRAVOLIOListView when a context menu is asked for where no item is.
''' </summary>
Public NotInheritable Class DRAVOLIOListViewEmptySpaceContextMenuRequestedEventArgs
    Inherits EventArgs

    Friend Sub New(pointPx As SKPoint, anchorRectPx As SKRect)
        Me.PointPx = pointPx
        Me.AnchorRectPx = anchorRectPx
    End Sub

    Public ReadOnly Property PointPx As SKPoint
    Public ReadOnly Property AnchorRectPx As SKRect
End Class
End Namespace
