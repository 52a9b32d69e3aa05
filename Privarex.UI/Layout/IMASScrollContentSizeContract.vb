Imports System.ComponentModel
Imports SkiaSharp

Namespace Layout

    '#<explain-tag>
    ''' <summary>
    ''' Describes a scroll content sizing provider with explicit viewport size.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASScrollContentSizeContract
        '#</explain-tag>

        Function GetDesiredScrollContentSize(context As DRAVOLIOSizeContext, viewportSize As SKSize) As SKSize

    End Interface

End Namespace
