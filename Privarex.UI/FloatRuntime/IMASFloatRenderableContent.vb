' Content that draws itself onto a Skia canvas within the given pixel bounds and theme context.
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace FloatRuntime

    Friend Interface IMASFloatRenderableContent

        Sub RenderFloat(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, boundsPx As SKRect)

    End Interface

End Namespace
