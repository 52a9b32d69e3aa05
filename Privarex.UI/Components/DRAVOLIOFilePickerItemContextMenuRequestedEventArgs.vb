' Carries a context menu request for one entry: the entry, plus an anchor rectangle and the
' pointer position in pixels. The constructor sets all three values, and they are read-only
' afterwards.
Imports System
Imports Privarex.UI.FileSystem
Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOFilePickerItemContextMenuRequestedEventArgs
    Inherits EventArgs

    Friend Sub New(entry As FileSystemEntry, anchorRectPx As SKRect, pointPx As SKPoint)
        _Entry = entry
        _AnchorRectPx = anchorRectPx
        _PointPx = pointPx
    End Sub

    Friend ReadOnly Property Entry As FileSystemEntry
    Friend ReadOnly Property AnchorRectPx As SKRect
    Friend ReadOnly Property PointPx As SKPoint
End Class
End Namespace
