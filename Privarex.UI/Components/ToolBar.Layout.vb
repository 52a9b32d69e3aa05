' Holds a toolbar layout: a bar rectangle and slots pairing an item index with a rectangle.
Imports SkiaSharp

Namespace Components
    ' ── Layout types ─────────────────────────────────────────────────────────

    Friend Structure DRAVOLIOToolbarLayoutSlot
        Friend ItemIndex As Integer
        Friend RectPx As SKRect
    End Structure

    Friend Structure DRAVOLIOToolbarLayout
        Friend BarRectPx As SKRect
        ''' <summary>
        ''' Nothing in a default instance, not an empty array.
        ''' </summary>
        Friend Slots() As DRAVOLIOToolbarLayoutSlot
    End Structure
End Namespace
