Imports System.ComponentModel
Imports SkiaSharp

Namespace Layout

    '#<explain-tag>
    ''' <summary>
    ''' Describes an intrinsic size provider for engine-owned reflection.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASIntrinsicSizeContract
        '#</explain-tag>

        Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult

    End Interface

End Namespace
