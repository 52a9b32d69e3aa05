' Measures a float surface from a size context, the available Skia size and a size intent,
' returning a size result.
Imports SkiaSharp

Namespace Layout

    Friend Interface IMASFloatSurfaceSizeContract

        Function MeasureFloatSurface(context As DRAVOLIOSizeContext, availableSize As SKSize, intent As DRAVOLIOSize) As DRAVOLIOSizeResult

    End Interface

End Namespace
