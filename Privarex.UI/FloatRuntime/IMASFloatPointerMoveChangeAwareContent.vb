Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace FloatRuntime

    '#<explain-tag>
    ''' <summary>
    ''' Optional ThemeHost coalescing hook for pointer-move frames.
    ''' </summary>
    ''' <remarks>
    ''' Content should return True only when pointer movement can change the last rendered float visual
    ''' or requires a fresh render frame. Return False for geometry-free hover or selection churn whose
    ''' final product-visible state is already represented by an earlier rendered mouse-move frame, so
    ''' ThemeHost can avoid invalidating the whole float layer for no visual reason.
    ''' </remarks>
    Friend Interface IMASFloatPointerMoveChangeAwareContent

        ''' <summary>
        ''' False lets ThemeHost skip invalidating the float layer. True when unsure only costs an
        ''' extra frame, while a wrong False leaves a stale visual on screen.
        ''' </summary>
        Function PointerMoveFloatVisualChanged(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean

    End Interface

End Namespace
