Imports SkiaSharp

Namespace Layout

    '#<explain-tag>
    ''' <summary>
    ''' Resolves semantic visual and content boxes from the single parent-provided render box.
    ''' </summary>
    Friend Interface IMASLayoutSemanticBoundsProvider
        '#</explain-tag>

        Function ResolveLayoutSemanticBounds(outerBounds As SKRect, sizeResult As DRAVOLIOSizeResult, defaultSlot As DRAVOLIOLayoutSlot) As DRAVOLIOLayoutSemanticBounds

    End Interface

End Namespace
