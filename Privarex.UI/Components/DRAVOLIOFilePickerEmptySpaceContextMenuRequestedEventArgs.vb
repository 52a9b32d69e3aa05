' Carries a context menu request made on empty picker space: an anchor rectangle and the pointer
' position, both in pixels as SkiaSharp values.
Imports System
Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOFilePickerEmptySpaceContextMenuRequestedEventArgs
    Inherits EventArgs

    Friend Sub New(anchorRectPx As SKRect, pointPx As SKPoint)
        _AnchorRectPx = anchorRectPx
        _PointPx = pointPx
    End Sub

    Friend ReadOnly Property AnchorRectPx As SKRect
    Friend ReadOnly Property PointPx As SKPoint
End Class
End Namespace
