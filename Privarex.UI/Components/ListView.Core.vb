' Declares the list view's display enums and a small record for a column resize grip hit.
Imports SkiaSharp

Namespace Components
    Public Enum DRAVOLIOListViewChromeMode
        Standalone
        Embedded
        Transparent
    End Enum

    ''' <summary>
    ''' IsValid is False in a default instance while ColumnIndex is 0, which is also a real index,
    ''' so test IsValid before trusting the other fields.
    ''' </summary>
    Friend Structure DRAVOLIOListViewColumnResizeHit
        Friend ColumnIndex As Integer
        Friend GripRectPx As SKRect
        Friend IsValid As Boolean
    End Structure

    Public Enum DRAVOLIOListViewColumnTextAlign
        Left
        Center
        Right
    End Enum

    Public Enum DRAVOLIOListViewItemKind
        Normal
        GroupHeader
    End Enum

    Public Enum DRAVOLIOListViewMode
        Details
        List
        LargeIcon
        Tiles
    End Enum

    Public Enum DRAVOLIOListViewSortDirection
        None
        Ascending
        Descending
    End Enum
End Namespace
