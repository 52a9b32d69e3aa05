Imports SkiaSharp

Namespace Components
''' <summary>
''' Raised by DRAVOLIOListView when a context menu is asked for over a selectable item.
''' </summary>
Public NotInheritable Class DRAVOLIOListViewItemContextMenuRequestedEventArgs
    Inherits EventArgs

    Friend Sub New(index As Integer, item As DRAVOLIOListViewItem, pointPx As SKPoint, anchorRectPx As SKRect)
        Me.Index = index
        Me.Item = item
        Me.PointPx = pointPx
        Me.AnchorRectPx = anchorRectPx
    End Sub

    Public ReadOnly Property Index As Integer
    Public ReadOnly Property Item As DRAVOLIOListViewItem
    ''' <summary>
    ''' Pointer position in host pixels; the anchor is the item's row.
    ''' </summary>
    Public ReadOnly Property PointPx As SKPoint
    Public ReadOnly Property AnchorRectPx As SKRect
End Class
End Namespace
