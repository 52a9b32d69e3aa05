' Holds the rectangles of a media container layout and of its footer, one SKRect field per region.
Imports SkiaSharp

Namespace Components
    Friend Structure DRAVOLIOMediaContainerLayoutPlan
        Friend Surface As SKRect
        Friend PreviewFrame As SKRect
        Friend Toolbar As SKRect
        Friend Stage As SKRect
        Friend Viewport As SKRect
        Friend Footer As SKRect
        ''' <summary>
        ''' Defaults to False; every rectangle in a default plan is all zeros.
        ''' </summary>
        Friend ToolbarFloating As Boolean
    End Structure

    Friend Structure DRAVOLIOMediaFooterLayoutPlan
        Friend IconChip As SKRect
        Friend IconGlyph As SKRect
        Friend ZoomBadge As SKRect
        Friend MenuButton As SKRect
        Friend MenuGlyph As SKRect
        Friend MenuSeparator As SKRect
        Friend InfoLine As SKRect
        Friend TitleText As SKRect
        Friend MetadataText As SKRect
    End Structure
End Namespace
